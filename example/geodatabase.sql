-- The example geodatabase for the command's default settings. Loading it again starts afresh.
DROP TABLE IF EXISTS andmeallikad, korgusallikad, kustutused, hooned, teed;
DROP SEQUENCE IF EXISTS public.etak_id_seq;

CREATE TABLE andmeallikad (objectid serial PRIMARY KEY, nimi text, kood integer);
INSERT INTO andmeallikad (nimi, kood) VALUES ('Ortofoto', 1), ('Välimõõdistus', 2), ('Põhikaart', 3);

CREATE TABLE korgusallikad (objectid serial PRIMARY KEY, nimi text, kood integer);
INSERT INTO korgusallikad (nimi, kood) VALUES ('Lidar', 1), ('GNSS', 2);

CREATE TABLE kustutused (objectid serial PRIMARY KEY, etak_id integer, kustutaja text, kuupaev timestamp, andmekiht text);

CREATE SEQUENCE public.etak_id_seq START 1000;

CREATE TABLE hooned (objectid serial PRIMARY KEY, shape polygon, nimi text,
    etak_id integer, korgusallikas integer, andmeallikas integer, geom_andmeallikas integer,
    looja text, loomisaeg timestamp, muutja text, muutmisaeg timestamp);
INSERT INTO hooned (shape, nimi, etak_id) VALUES ('((0,0),(0,10),(10,10),(10,0))', 'Vana maja', 1);

CREATE TABLE teed (objectid serial PRIMARY KEY, shape path, nimi text,
    etak_id integer, korgusallikas integer, andmeallikas integer, geom_andmeallikas integer,
    looja text, loomisaeg timestamp, muutja text, muutmisaeg timestamp);
INSERT INTO teed (shape, nimi, etak_id) VALUES ('[(0,0),(50,0),(50,50)]', 'Metsatee', 2);
