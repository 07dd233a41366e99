-- A small declaration for the second quarter of 2026 (ID 1): PUIT is the material category, RAIE
-- the cutting-right one. Sales and purchase invoices in each.
INSERT INTO GRCOMPANY (ID, Code, Name, REGNO, TAXOFFICECODE, Country) VALUES
  (1, 'MESI', 'Metsaühistu Põõsas OÜ', '10000001', '', 'EE'),
  (2, 'SAEK', 'Saeveski AS', '20000002', 'FI', 'SE'),
  (3, 'PUUL', 'Puuladu SIA', '30000003', '', 'LV');
INSERT INTO SAFOPTION VALUES (1, 'Owner', '1');
INSERT INTO GRCURRENCY VALUES (1, 'EUR');
INSERT INTO GRARTICLECAT VALUES (1, 'PUIT'), (2, 'RAIE'), (3, 'MUU');
INSERT INTO GRARTICLECATREL (IDGRARTICLE, IDGRARTICLECAT) VALUES (10, 1), (20, 2), (30, 3);
INSERT INTO vpinvoicesmadeout VALUES (1, '2026-06-30', 'b');
INSERT INTO SDINVOICE (ID, Dealdate, IDGRCURRENCY, TotalAmountBase, Explanation) VALUES
  (101, '2026-04-15', 1, 1200, ''), (102, '2026-05-20', 1, 3000, '4711');
INSERT INTO SDINVOICEROW (IDSDINVOICE, IDGRARTICLE, Quantity) VALUES (101, 10, 12), (101, 10, 8), (102, 20, 150);
INSERT INTO PDINVOICE (ID, Dealdate, IDGRCURRENCY, TotalAmountBase, Explanation) VALUES
  (201, '2026-04-02', 1, 800, ''), (202, '2026-06-11', 1, 2500, '4712');
INSERT INTO PDINVOICEROW (IDPDINVOICE, IDGRARTICLE, Quantity) VALUES (201, 10, 40), (202, 20, 90);
INSERT INTO GDTAX (IDGDOCUMENT, TaxAmountBase) VALUES (101, 240), (102, 600), (201, 160), (202, 500);
INSERT INTO vpimadeoutdoc (idvpinvoicesmadeout, IDGRCOMPANY, IDGDOCUMENT, SourceDocNo) VALUES
  (1, 2, 101, 'A-101'), (1, 3, 102, 'A-102'), (1, 3, 201, 'O-201'), (1, 2, 202, 'O-202');
