-- Preia facturile de achizitie din SAF-T in jurnalul de cumparari al dosarului.
-- Sectiunile se numesc prin cod: [O.DT.SAFT.2] = facturile SAF-T, [O.JC] = jurnalul de cumparari.
DELETE FROM [O.JC];
INSERT INTO [O.JC] ("DATA", "NR", "FURNIZOR", "CUI", "BAZA", "TVA", "TOTAL")
SELECT CAST("DATA" AS date), "NR", "FURNIZOR", "CUI", "BAZA", "TVA", "TOTAL_CU_TVA_FACTURAT"
FROM [O.DT.SAFT.2]
ORDER BY "DATA", "NR";
