-- A small time-clock (checador) database for MariaDB, for runs and tests of 006's import:
--   mysql -uroot -e "CREATE DATABASE checador" && mysql -uroot checador < checador_mariadb.sql
CREATE TABLE empresa_configuracion (id INT PRIMARY KEY, nombre VARCHAR(120), rfc VARCHAR(13), esquema_bd INT);
CREATE TABLE sucursales (id INT AUTO_INCREMENT PRIMARY KEY, nombre VARCHAR(80), direccion VARCHAR(200), activo TINYINT(1));
CREATE TABLE usuarios (id INT AUTO_INCREMENT PRIMARY KEY, usuario VARCHAR(40), nombre VARCHAR(80), password VARCHAR(100), activo TINYINT(1), id_sucursal INT);
CREATE TABLE formularios (id INT AUTO_INCREMENT PRIMARY KEY, nombre_formulario VARCHAR(80), descripcion VARCHAR(200));
CREATE TABLE permisos (id INT AUTO_INCREMENT PRIMARY KEY, id_usuario INT, id_formulario INT, puede_abrir TINYINT(1));
CREATE TABLE usuario_sucursales (id INT AUTO_INCREMENT PRIMARY KEY, id_usuario INT, id_sucursal INT);
CREATE TABLE bitacora (id INT AUTO_INCREMENT PRIMARY KEY, fecha DATETIME, usuario VARCHAR(40), accion VARCHAR(40), detalle TEXT);
CREATE TABLE empleadosreal (id INT AUTO_INCREMENT PRIMARY KEY, numero_checada INT, nombre VARCHAR(80), apellido VARCHAR(80), id_sucursal INT,
  activo TINYINT(1), fecha_ingreso DATE, hora_entrada TIME, hora_salida TIME, tolerancia_min INT);
CREATE TABLE relojes (id INT AUTO_INCREMENT PRIMARY KEY, nombre VARCHAR(80), ip VARCHAR(40), puerto INT, serial VARCHAR(40), id_sucursal INT, activo TINYINT(1));
CREATE TABLE checadas (id INT AUTO_INCREMENT PRIMARY KEY, id_empleado INT, numero_checada INT, fecha_hora DATETIME, tipo_marca INT, id_reloj INT);

INSERT INTO empresa_configuracion VALUES (1, 'Abarrotes Prueba', 'XAXX010101000', 1);
INSERT INTO sucursales VALUES (1, 'Matriz', 'Centro 1', 1), (2, 'Norte', 'Norte 20', 1);
INSERT INTO usuarios VALUES (1, 'checador_admin', 'Admin Checador', 'x', 1, 1), (2, 'rh', 'Recursos Humanos', 'x', 1, 2);
INSERT INTO formularios VALUES (1, 'frmChecadas', 'Checadas'), (2, 'frmEmpleados', 'Empleados');
INSERT INTO permisos VALUES (1, 1, 1, 1), (2, 1, 2, 1), (3, 2, 2, 1);
INSERT INTO usuario_sucursales VALUES (1, 1, 1), (2, 2, 2);
INSERT INTO bitacora VALUES (1, '2026-12-01 08:00:00', 'checador_admin', 'ALTA', 'Alta de empleado 101');
INSERT INTO empleadosreal VALUES (1, 101, 'Ana', 'Lopez', 1, 1, '2025-01-15', '08:00:00', '17:00:00', 10),
  (2, 102, 'Beto', 'Ruiz', 2, 1, '2025-03-01', '09:00:00', '18:00:00', 5), (3, 103, 'Carla', 'Diaz', 1, 0, '0000-00-00', NULL, NULL, 0);
INSERT INTO relojes VALUES (1, 'Entrada matriz', '127.0.0.1', 4370, 'SIM123', 1, 1);
INSERT INTO checadas VALUES (1, 1, 101, '2026-12-01 07:58:10', 0, 1), (2, 1, 101, '2026-12-01 17:02:00', 1, 1),
  (3, 2, 102, '2026-12-01 09:01:30', 0, 1);
