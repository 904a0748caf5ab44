-- Preia facturile de vanzare din SAF-T in jurnalul de vanzari al dosarului.
-- Sectiunile se numesc prin cod: [N.DT.SAFT.2] = facturile SAF-T, [N.JV] = jurnalul de vanzari.
DELETE FROM [N.JV];
INSERT INTO [N.JV] ("DATA", "NR", "CLIENT", "CUI", "BAZA", "TVA", "TOTAL")
SELECT CAST("DATA" AS date), "NR", "CLIENT", "CUI", "BAZA", "TVA", "TOTAL_CU_TVA_FACTURAT"
FROM [N.DT.SAFT.2]
ORDER BY "DATA", "NR";
