Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class HostTests
    ''' <summary>Once the settings dialog is open: sets the value of setting sKey and clicks the button sButton.</summary>
    Private Shared Function Answer(sKey As String, sValue As String, sButton As String) As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               If Application.OpenForms.Count = 0 Then Return
                               t.Stop()
                               Dim f As Form = Application.OpenForms(0)
                               ' This expects the dialog to hold a grid named grdSettings with
                               ' keys in column 0 and values in column 1. Find(...)(0) throws if
                               ' the grid or the button is absent.
                               For Each r As DataGridViewRow In CType(f.Controls.Find("grdSettings", True)(0), DataGridView).Rows
                                   If CStr(r.Cells(0).Value) = sKey Then r.Cells(1).Value = sValue
                               Next
                               CType(f.Controls.Find(sButton, True)(0), Button).PerformClick()
                           End Sub
        t.Start()
        ' The timer is returned so the caller's Using block disposes of it once the dialog has
        ' returned.
        Return t
    End Function

    <Fact>
    Public Sub SettingsDialogKeepsEditsOnlyOnOK()
        Using host As New PluginHost()
            Dim dm = host.Start()
            ' Cancel must discard the edit, so server_ip keeps the value loaded from the sample
            ' settings.
            Using Answer("server_ip", "otherhost", "btnCancel")
                Assert.Equal(DialogResult.Cancel, dm.ShowSettingsForm())
            End Using
            Assert.Equal("localhost", host.Settings("server_ip"))
            ' OK must write the edit back into the same Hashtable that the host handed to
            ' SetSettings.
            Using Answer("door_filter", "Front", "btnOK")
                Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
            End Using
            Assert.Equal("Front", host.Settings("door_filter"))
            ' A key that was absent and is left empty stays absent.
            Assert.False(host.Settings.ContainsKey("reader_filter"))
        End Using
    End Sub

    <Fact>
    Public Sub AssemblyOnlyInClientPathIsResolvedByName()
        ' Unique directory and assembly names keep the probe from matching an assembly that is
        ' already loaded or left over from an earlier run.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "ccure-client-" & Guid.NewGuid().ToString("N"))
        Dim sName As String = "CcureProbe" & Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(sDir)
        ' This compiles an empty class into a DLL that exists only in that directory, so only the
        ' ccure_client_path setting can lead the loader to it.
        Dim res As CompilerResults = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(
            New CompilerParameters With {.OutputAssembly = Path.Combine(sDir, sName & ".dll")}, "public class Probe {}")
        Assert.False(res.Errors.HasErrors, String.Join(vbLf, res.Output.Cast(Of String)))
        Using host As New PluginHost()
            host.Start("ccure_client_path", sDir)
            ' Loading by bare name succeeds only if the plug-in resolves assemblies from the
            ' configured path, and Location proves the file came from there.
            Assert.Equal(sDir, Path.GetDirectoryName(Assembly.Load(sName).Location))
        End Using
    End Sub
End Class
