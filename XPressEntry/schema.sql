-- The program database (MariaDB): the tables and columns that the plug-in's SQL, the cDb lookups and the stored models use.

CREATE TABLE IF NOT EXISTS companies (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  name VARCHAR(255),
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS users (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  active TINYINT(1) NOT NULL DEFAULT 1,
  first_name VARCHAR(255),
  last_name VARCHAR(255),
  mi VARCHAR(255),
  is_visitor TINYINT(1) NOT NULL DEFAULT 0,
  is_host TINYINT(1) NOT NULL DEFAULT 0,
  host_id INT,
  guid VARCHAR(255),
  company_id INT,
  user_profile_id INT,
  picture_id INT,
  current_zone_id INT,
  current_zone_timestamp DATETIME(6),
  last_seen_timestamp DATETIME(6),
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id),
  KEY (external_data)
);

CREATE TABLE IF NOT EXISTS udfs (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  name VARCHAR(255),
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS udf_values (
  id INT AUTO_INCREMENT PRIMARY KEY,
  user_id INT NOT NULL,
  udf_id INT NOT NULL,
  value TEXT,
  UNIQUE KEY (user_id, udf_id)
);

CREATE TABLE IF NOT EXISTS pictures (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  picture LONGBLOB,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS badges (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  badge_no VARCHAR(255),
  facility_code VARCHAR(255),
  activation_date DATETIME,
  expiration_date DATETIME,
  invalid VARCHAR(255),
  user_id INT,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id),
  KEY (external_data),
  KEY (user_id)
);

CREATE TABLE IF NOT EXISTS groups (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  name VARCHAR(255),
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS groups_users (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  user_id INT,
  group_id INT,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS zones (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  name VARCHAR(255),
  description VARCHAR(255),
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS readers (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  name VARCHAR(255),
  door_id INT,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS doors (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  name VARCHAR(255),
  zone_1_id INT,
  zone_2_id INT,
  external_entry_reader_id INT,
  external_exit_reader_id INT,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id),
  KEY (external_data)
);

CREATE TABLE IF NOT EXISTS timezones (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  name VARCHAR(255),
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS timezone_intervals (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  timezone_id INT,
  sunday TINYINT(1) NOT NULL DEFAULT 0,
  monday TINYINT(1) NOT NULL DEFAULT 0,
  tuesday TINYINT(1) NOT NULL DEFAULT 0,
  wednesday TINYINT(1) NOT NULL DEFAULT 0,
  thursday TINYINT(1) NOT NULL DEFAULT 0,
  friday TINYINT(1) NOT NULL DEFAULT 0,
  saturday TINYINT(1) NOT NULL DEFAULT 0,
  start_time DATETIME,
  end_time DATETIME,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS groups_zones (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  group_id INT,
  zone_id INT,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS groups_readers (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  group_id INT,
  reader_id INT,
  timezone_id INT,
  deleted_at DATETIME,
  updated_at DATETIME,
  KEY (external_id)
);

CREATE TABLE IF NOT EXISTS badge_activities (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  timestamp DATETIME(6),
  entry_granted TINYINT(1) NOT NULL DEFAULT 0,
  notes TEXT,
  user_name VARCHAR(255),
  user_id INT,
  full_text TEXT,
  door_id INT,
  zone_start_id INT,
  zone_end_id INT,
  KEY (external_id),
  KEY (user_id, timestamp)
);

CREATE TABLE IF NOT EXISTS fingerprints (
  id INT AUTO_INCREMENT PRIMARY KEY,
  external_id VARCHAR(255),
  created_at DATETIME
);

CREATE TABLE IF NOT EXISTS startup_import_databases (
  id INT AUTO_INCREMENT PRIMARY KEY,
  connection_type VARCHAR(50),
  connection_string TEXT
);

CREATE TABLE IF NOT EXISTS startup_import_tables (
  id INT AUTO_INCREMENT PRIMARY KEY,
  startup_import_id INT NOT NULL,
  table_name VARCHAR(255),
  import_sql TEXT
);
