-- A few host rows for the example: company DEMO, monthly in 2024, settlements for April-June,
-- one sale and one purchase in May. Loaded by: bash stubs/db.sh example/dati.sql
INSERT INTO tabatti (codditt, tb_anno, tb_codatti, tb_atmentri) VALUES ('DEMO', 2024, 1, 'M');
INSERT INTO tablipe (codditt, tb_lipeanno, tb_lipemese, tb_lpmentri, tb_lipecodatti, tb_totivadov)
  VALUES ('DEMO', 2024, 4, 'M', 0, 120), ('DEMO', 2024, 5, 'M', 0, 220), ('DEMO', 2024, 6, 'M', 0, 80);
INSERT INTO tabduri (codditt, tb_anno, tb_utipreg, tb_unumreg, tb_ucodatti)
  VALUES ('DEMO', 2024, 'V', 1, 1), ('DEMO', 2024, 'A', 1, 1);
INSERT INTO anagra (codditt, an_conto, an_descr1, an_pariva)
  VALUES ('DEMO', 1001, 'Cliente', '01234567890'), ('DEMO', 2001, 'Fornitore', '09876543210');
INSERT INTO tabciva (tb_codciva, tb_desciva, tb_tipiva) VALUES ('22', 'Aliquota 22%', 1);
INSERT INTO tabcauc (tb_codcauc, tb_tipreg2) VALUES ('1', ' ');
INSERT INTO moviva (codditt, mi_datreg3, mi_tregiva, mi_nregiva, mi_contocf, mi_codiva, mi_causale, mi_imponib, mi_importo, mi_aliqiva)
  VALUES ('DEMO', '2024-05-10', 'V', 1, 1001, '22', '1', 1000, 220, 22),
         ('DEMO', '2024-05-20', 'A', 1, 2001, '22', '1', 400, 88, 22);
