-- Stand-in for the outside MySQL databases of MisParkings (parkapp) and 3access, with the columns
-- that src/funciones_publicas.vb reads; loaded into Debian's MariaDB by stubs/run.sh.
CREATE DATABASE IF NOT EXISTS parkapp;
CREATE DATABASE IF NOT EXISTS 3access;
CREATE TABLE IF NOT EXISTS parkapp.parkings (id INT PRIMARY KEY, name VARCHAR(100));
CREATE TABLE IF NOT EXISTS parkapp.users (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100), email VARCHAR(150));
CREATE TABLE IF NOT EXISTS parkapp.customers (id INT AUTO_INCREMENT PRIMARY KEY, id_user INT, surname VARCHAR(100));
CREATE TABLE IF NOT EXISTS parkapp.bookings (id INT AUTO_INCREMENT PRIMARY KEY, reference VARCHAR(50), id_parking INT, id_customer INT,
  id_payment_method INT, id_booking_state INT, start_datetime DATETIME, end_datetime DATETIME, final_price DECIMAL(10,2),
  purchase_datetime DATETIME, creation_datetime DATETIME, phone_contact VARCHAR(30), observations VARCHAR(500));
CREATE TABLE IF NOT EXISTS parkapp.bookings_credentials (id INT AUTO_INCREMENT PRIMARY KEY, id_booking INT, number VARCHAR(20));
CREATE TABLE IF NOT EXISTS parkapp.booking_cancellations (id INT AUTO_INCREMENT PRIMARY KEY, id_booking INT, cancellation_datetime DATETIME);
CREATE TABLE IF NOT EXISTS 3access.payment (pa_id INT AUTO_INCREMENT PRIMARY KEY, pa_amount DECIMAL(10,2), pa_dateTime DATETIME);
CREATE TABLE IF NOT EXISTS 3access.presentCredential (pc_id INT AUTO_INCREMENT PRIMARY KEY, pc_cr_id INT NULL);
CREATE USER IF NOT EXISTS 'misparkings'@'%' IDENTIFIED BY 'misparkings';
GRANT ALL ON parkapp.* TO 'misparkings'@'%';
GRANT ALL ON 3access.* TO 'misparkings'@'%';
