CREATE TABLE users (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  [user] VARCHAR(20) COLLATE NOCASE UNIQUE,
  pass VARCHAR(32),
  name VARCHAR(50),
  l_date DATETIME,
  l_latitude DOUBLE,
  l_longitude DOUBLE,
  l_speed DOUBLE,
  l_course DOUBLE
);
CREATE TABLE gpslist (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  [user] INT,
  mobile VARCHAR(16),
  x DOUBLE,
  y DOUBLE,
  speed DOUBLE,
  course DOUBLE,
  gid VARCHAR(12),
  wdate DATETIME
);
CREATE TABLE shares (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  [from] INT,
  [to] INT
);
