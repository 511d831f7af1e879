-- Stand-in for the web host's database that command 001 reads (host webhost.example, database webhost),
-- which can't be had here: an empty database and the user that CThreadTask names, on the same MariaDB.
-- The line "127.0.0.1 webhost.example" in /etc/hosts points the host name at this machine.
DROP DATABASE IF EXISTS webhost;
CREATE DATABASE webhost CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '<DB_USER>'@'localhost' IDENTIFIED BY '<DB_PASSWORD>';
GRANT ALL ON webhost.* TO '<DB_USER>'@'localhost';
