"""Analiza de materialitate: indicatorii foii B.5.1 din balanta anului.
  analiza_saft.py FOLDER_AN
10 Active totale: soldurile finale debitoare nete ale claselor 2-5; 20 Cifra de afaceri: rulajul creditor
net al conturilor 70x; 30 Profit inainte de impozitare: rulajul net al clasei 7 minus cel al clasei 6 fara 691.
"""
import os
import sys

from parteneri_saft import num, rulaje, tabel_luna
from raport_html_utils import scrie_csv, scrie_raport

if __name__ == "__main__":
    an = sys.argv[1]
    sold = {c["CONT"]: num(c["SID"]) - num(c["SIC"]) for c in tabel_luna(an, "Conturi")}
    rulaj = rulaje(an)
    for cont, (d, c) in rulaj.items():
        sold[cont] = sold.get(cont, 0.0) + d - c
    active = sum((s for cont, s in sold.items() if cont[:1] in "2345" and s > 0), 0.0)
    cifra = sum((c - d for cont, (d, c) in rulaj.items() if cont.startswith("70")), 0.0)
    venituri = sum((c - d for cont, (d, c) in rulaj.items() if cont.startswith("7")), 0.0)
    cheltuieli = sum((d - c for cont, (d, c) in rulaj.items() if cont.startswith("6") and not cont.startswith("691")), 0.0)
    rez = [[10, "Active totale", round(active, 2)], [20, "Cifra de afaceri", round(cifra, 2)],
           [30, "Profit inainte de impozitare", round(venituri - cheltuieli, 2)]]
    col = ["NR", "INDICATOR", "VALOARE"]
    scrie_csv(os.path.join(an, "export-SAFT-MATERIALITATE.csv"), col, rez)
    scrie_raport(os.path.join(an, "raport-SAFT-MATERIALITATE.txt"), "Analiza de materialitate",
                 ["Indicatorii calculati din SAF-T pentru foaia B.5.1 (Pragul de semnificatie), coloana An curent:", (col, rez)])
