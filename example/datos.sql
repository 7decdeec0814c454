-- A few rows for the example: one student of generation 2022 in plan 2006 of career 002, the
-- workshops of levels 5 to 10, her kardex, one pre-registration and the school cycles.
INSERT INTO alumnos VALUES ('91899', 'Ana Torres Medina', '002', 2006, 2022, 1, 8.7);

INSERT INTO materias VALUES (1101, 'TALLER DE SINTESIS V', 'TS5', 1, 12, 1, 1);
INSERT INTO materias VALUES (1102, 'TALLER DE SINTESIS VI', 'TS6', 1, 12, 1, 1);
INSERT INTO materias VALUES (1103, 'TALLER DE SINTESIS VII', 'TS7', 1, 12, 1, 1);
INSERT INTO materias VALUES (1104, 'TALLER DE SINTESIS VIII', 'TS8', 1, 12, 1, 1);
INSERT INTO materias VALUES (1105, 'SERVICIO SOCIAL', 'SS', 1, 20, 1, 3);
INSERT INTO materias VALUES (1106, 'TALLER DE SINTESIS X', 'TS10', 1, 10, 1, 1);

INSERT INTO planes_estudio VALUES ('002', 2006, 400, 350, 50);
INSERT INTO plan_materias VALUES ('002', 2006, 1101, 5);
INSERT INTO plan_materias VALUES ('002', 2006, 1102, 6);
INSERT INTO plan_materias VALUES ('002', 2006, 1103, 7);
INSERT INTO plan_materias VALUES ('002', 2006, 1104, 8);
INSERT INTO plan_materias VALUES ('002', 2006, 1105, 9);
INSERT INTO plan_materias VALUES ('002', 2006, 1106, 10);

INSERT INTO requisitos VALUES ('002', 2006, 1102, 1101);
INSERT INTO requisitos VALUES ('002', 2006, 1103, 1102);
INSERT INTO requisitos VALUES ('002', 2006, 1104, 1103);
INSERT INTO materias_siguientes VALUES ('002', 2006, 1101, 1102, 0);
INSERT INTO materias_siguientes VALUES ('002', 2006, 1102, 1103, 0);
INSERT INTO materias_siguientes VALUES ('002', 2006, 1103, 1104, 0);

INSERT INTO profesores VALUES (777, 'Arq. Maria Gomez');
INSERT INTO profesores VALUES (778, 'Arq. Pedro Ruiz');
INSERT INTO grupos VALUES (1103, '001', 777, '2025-2026', 'S2');
INSERT INTO grupos VALUES (1103, '002', 778, '2025-2026', 'S2');

INSERT INTO kardex VALUES ('91899', 1101, 'A', 1, 1, '2024-2025', 'S2', '9');
INSERT INTO kardex VALUES ('91899', 1102, 'A', 1, 1, '2025-2026', 'S1', '8');
INSERT INTO preinscripciones VALUES ('91899', 1103, '2025-2026', 'S2', '2026-01-12', 'Arq. Maria Gomez', 1, 1);

INSERT INTO ciclos_escolares VALUES ('2024-2025', 'S1', 'AGOSTO-DICIEMBRE 2024');
INSERT INTO ciclos_escolares VALUES ('2024-2025', 'S2', 'ENERO-JULIO 2025');
INSERT INTO ciclos_escolares VALUES ('2025-2026', 'S1', 'AGOSTO-DICIEMBRE 2025');
INSERT INTO ciclos_escolares VALUES ('2025-2026', 'S2', 'ENERO-JULIO 2026');
