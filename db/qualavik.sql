-- QualaVik's database on MariaDB: the tables that the program reads and one first user
-- (admin, password admin). Safe to load again over an existing install.
CREATE DATABASE IF NOT EXISTS qualavik CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'qualavik'@'localhost' IDENTIFIED BY 'qualavik';
GRANT ALL ON qualavik.* TO 'qualavik'@'localhost';
USE qualavik;

-- clave holds SHA-256 of the password, in hex.
CREATE TABLE IF NOT EXISTS usuario (
    id INT AUTO_INCREMENT PRIMARY KEY,
    usuario VARCHAR(50) NOT NULL UNIQUE,
    clave CHAR(64) NOT NULL
);

CREATE TABLE IF NOT EXISTS parametro (
    id INT AUTO_INCREMENT PRIMARY KEY,
    nombre VARCHAR(100) NOT NULL UNIQUE,
    valor VARCHAR(255) NOT NULL,
    descripcion VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS comunicacion (
    id INT AUTO_INCREMENT PRIMARY KEY,
    asunto VARCHAR(200) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS comunicacion_linea (
    id INT AUTO_INCREMENT PRIMARY KEY,
    id_comunicacion INT NOT NULL REFERENCES comunicacion (id),
    observaciones VARCHAR(1000) NOT NULL DEFAULT '',
    fecha DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- A task comes from a line of a communication; en_curso marks the tasks in progress.
CREATE TABLE IF NOT EXISTS tarea (
    id INT AUTO_INCREMENT PRIMARY KEY,
    id_usuario INT NOT NULL REFERENCES usuario (id),
    id_comunicacion_linea INT NOT NULL REFERENCES comunicacion_linea (id),
    descripcion VARCHAR(200) NOT NULL,
    observaciones VARCHAR(1000) NOT NULL DEFAULT '',
    en_curso BOOLEAN NOT NULL DEFAULT TRUE
);

-- A user may use a form, named as the form's Name, with this row.
CREATE TABLE IF NOT EXISTS permiso (
    id_usuario INT NOT NULL REFERENCES usuario (id),
    formulario VARCHAR(100) NOT NULL,
    PRIMARY KEY (id_usuario, formulario)
);

INSERT IGNORE INTO usuario (id, usuario, clave) VALUES (1, 'admin', SHA2('admin', 256));
INSERT IGNORE INTO permiso (id_usuario, formulario) VALUES (1, 'FrmAdmTareas');
