"""Registrul jurnal al anului: liniile notelor contabile, cu diferenta debit - credit a notei.
  registru_jurnal_saft.py FOLDER_AN
"""
import os
import sys

from parteneri_saft import num, tabel
from raport_html_utils import scrie_csv

if __name__ == "__main__":
    an = sys.argv[1]
    note = sorted(tabel(an, "Note"), key=lambda n: (n["DATA"], n["JURNAL"], n["NR"]))
    dif = {}
    for n in note:
        dif[(n["JURNAL"], n["NR"])] = dif.get((n["JURNAL"], n["NR"]), 0.0) + num(n["DEBIT"]) - num(n["CREDIT"])
    col = ["DATA", "NR", "JURNAL", "EXPLICATIE", "CONT", "DEBIT", "CREDIT", "DIFERENTA_NOTA"]
    scrie_csv(os.path.join(an, "export-SAFT-RJ.csv"), col,
              [[n["DATA"], n["NR"], n["JURNAL"], n["EXPLICATIE"], n["CONT"], num(n["DEBIT"]), num(n["CREDIT"]),
                round(dif[(n["JURNAL"], n["NR"])], 2)] for n in note], total=["DEBIT", "CREDIT"])
