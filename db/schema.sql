-- Schema of the enrolment data: the tables that CSQL reads and those from which the enrolment
-- program loads the tables it hands to CdllInscribirTaller.
-- Codes: clave_tipo 1 obligatory, 2 optional (TIPOMATERIA); clave_area 1 ART, 2 DUI, 3 SS (AREAS);
-- clave_tipo_examen 1 ORDINARIO, 2 REGU, 3 TITULO (TIPOEXAMEN); estado_materia 'A' approved,
-- 'R' failed. clave_ciclo_escolar is '2025-2026'; periodo 'S1' runs August to December and 'S2'
-- January to July; ciclo_meses ends with the period's calendar year ('AGOSTO-DICIEMBRE 2025').
-- tipo_ingreso 5 is an exchange student and 6 a mobility one. id_edo_preinscripcion 0 is a
-- pre-registration not yet authorised; id_tipo_modalidad is its modality.

CREATE TABLE alumnos (
    clave_unica VARCHAR(10) NOT NULL PRIMARY KEY,
    nombre VARCHAR(100) NOT NULL,
    clave_carrera VARCHAR(5) NOT NULL,
    plan_estudios SMALLINT NOT NULL,
    generacion SMALLINT NOT NULL,
    tipo_ingreso SMALLINT NOT NULL,
    promedio DECIMAL(4, 2) NOT NULL
);

CREATE TABLE materias (
    clave_materia INT NOT NULL PRIMARY KEY,
    nombre VARCHAR(100) NOT NULL,
    clave_habitat VARCHAR(10) NOT NULL,
    numero_examenes SMALLINT NOT NULL,
    creditos SMALLINT NOT NULL,
    clave_tipo SMALLINT NOT NULL,
    clave_area SMALLINT NOT NULL
);

CREATE TABLE planes_estudio (
    clave_carrera VARCHAR(5) NOT NULL,
    plan_estudios SMALLINT NOT NULL,
    total_creditos SMALLINT NOT NULL,
    creditos_obligatorios SMALLINT NOT NULL,
    creditos_optativos SMALLINT NOT NULL,
    PRIMARY KEY (clave_carrera, plan_estudios)
);

CREATE TABLE plan_materias (
    clave_carrera VARCHAR(5) NOT NULL,
    plan_estudios SMALLINT NOT NULL,
    clave_materia INT NOT NULL,
    nivel SMALLINT NOT NULL,
    PRIMARY KEY (clave_carrera, plan_estudios, clave_materia)
);

CREATE TABLE requisitos (
    clave_carrera VARCHAR(5) NOT NULL,
    plan_estudios SMALLINT NOT NULL,
    clave_materia INT NOT NULL,
    clave_materia_r INT NOT NULL
);

CREATE TABLE revalidaciones (
    clave_carrera VARCHAR(5) NOT NULL,
    plan_estudios SMALLINT NOT NULL,
    clave_materia INT NOT NULL,
    clave_materia_revalidada INT NOT NULL
);

CREATE TABLE materias_siguientes (
    clave_carrera VARCHAR(5) NOT NULL,
    plan_estudios SMALLINT NOT NULL,
    clave_materia INT NOT NULL,
    clave_materia_siguiente INT NOT NULL,
    materia_comun SMALLINT NOT NULL
);

CREATE TABLE profesores (
    rpe_profesor INT NOT NULL PRIMARY KEY,
    profesor VARCHAR(100) NOT NULL
);

CREATE TABLE grupos (
    clave_materia INT NOT NULL,
    clave_grupo VARCHAR(3) NOT NULL,
    rpe_profesor INT NOT NULL,
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL
);

CREATE TABLE kardex (
    clave_unica VARCHAR(10) NOT NULL,
    clave_materia INT NOT NULL,
    estado_materia VARCHAR(1) NOT NULL,
    numero_oportunidad SMALLINT NOT NULL,
    clave_tipo_examen SMALLINT NOT NULL,
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL,
    calificacion VARCHAR(3) NOT NULL
);

CREATE TABLE inscripciones (
    clave_unica VARCHAR(10) NOT NULL,
    clave_materia INT NOT NULL,
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL,
    clave_grupo VARCHAR(3) NOT NULL,
    rpe_profesor INT NOT NULL,
    num_oportunidad SMALLINT NOT NULL
);

CREATE TABLE preinscripciones (
    clave_unica VARCHAR(10) NOT NULL,
    clave_materia INT NOT NULL,
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL,
    fecha VARCHAR(10) NOT NULL,
    autorizo VARCHAR(100) NOT NULL,
    id_edo_preinscripcion SMALLINT NOT NULL,
    id_tipo_modalidad SMALLINT NOT NULL
);

CREATE TABLE autorizaciones_revalidadas (
    id_autorizacion INT NOT NULL PRIMARY KEY,
    clave_unica VARCHAR(10) NOT NULL,
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL,
    clave_materia_revalidada INT NOT NULL,
    clave_materia_inscribir INT NOT NULL,
    rpe_profesor INT NOT NULL,
    fecha_autorizacion VARCHAR(10) NOT NULL
);

CREATE TABLE autorizaciones (
    id_autorizacion INT NOT NULL PRIMARY KEY,
    clave_unica VARCHAR(10) NOT NULL,
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL,
    clave_materia INT NOT NULL,
    rpe_profesor INT NOT NULL,
    fecha_autorizacion VARCHAR(10) NOT NULL
);

CREATE TABLE ciclos_escolares (
    clave_ciclo_escolar VARCHAR(9) NOT NULL,
    periodo VARCHAR(2) NOT NULL,
    ciclo_meses VARCHAR(30) NOT NULL
);
