"""Anomaliile SAF-T ale anului: sinteza si, pentru fiecare regula care a gasit ceva, fisierul tranzactiilor ei.
  anomalii_saft.py FOLDER_AN
001 note contabile neechilibrate, 002 solduri finale declarate diferite de cele recalculate,
003 numere de factura repetate la acelasi partener, 004 plati al caror document nu este o factura.
"""
import glob
import os
import sys

from parteneri_saft import num, rulaje, tabel, tabel_luna
from raport_html_utils import scrie_csv


def neechilibrate(an):
    note, dif = tabel(an, "Note"), {}
    for n in note:
        dif[n["NR"]] = dif.get(n["NR"], 0.0) + num(n["DEBIT"]) - num(n["CREDIT"])
    rele = {k: round(v, 2) for k, v in dif.items() if abs(v) >= 0.005}
    return (["DATA", "NR", "JURNAL", "EXPLICATIE", "CONT", "DEBIT", "CREDIT", "DIFERENTA_NOTA"],
            [[n["DATA"], n["NR"], n["JURNAL"], n["EXPLICATIE"], n["CONT"], num(n["DEBIT"]), num(n["CREDIT"]), rele[n["NR"]]]
             for n in note if n["NR"] in rele], len(rele), sum((abs(v) for v in rele.values()), 0.0))


def solduri_declarate(an):
    initial = {r["CONT"]: num(r["SID"]) - num(r["SIC"]) for r in tabel_luna(an, "Conturi")}
    declarat = {r["CONT"]: (r["DENUMIRE"], num(r["SFD"]) - num(r["SFC"])) for r in tabel_luna(an, "Conturi", ultima=True)}
    sold = dict(initial)
    for cont, (d, c) in rulaje(an).items():
        sold[cont] = sold.get(cont, 0.0) + d - c
    rez = [[cont, den, round(d, 2), round(sold.get(cont, 0.0), 2), round(d - sold.get(cont, 0.0), 2)]
           for cont, (den, d) in sorted(declarat.items()) if abs(d - sold.get(cont, 0.0)) >= 0.005]
    return (["CONT", "DENUMIRE", "SOLD_FINAL_NET_DECLARAT", "SOLD_FINAL_NET_RECALCULAT", "DIFERENTA_SOLD_FINAL"],
            rez, len(rez), sum((abs(r[4]) for r in rez), 0.0))


def facturi_repetate(an):
    rez = []
    for tip, nume in (("VANZARE", "FacturiVanzare"), ("ACHIZITIE", "FacturiAchizitie")):
        facturi = {}
        for l in tabel(an, nume):
            f = facturi.setdefault((l["PARTENER_ID"], l["NR"]), {}).setdefault(l["DATA"], [0.0, 0.0])
            f[0] += num(l["BAZA"])
            f[1] += num(l["TVA"])
        for (pid, nr), date in sorted(facturi.items()):
            if len(date) > 1:
                rez += [[tip, nr, d, pid, round(v[0], 2), round(v[1], 2)] for d, v in sorted(date.items())]
    return (["TIP", "NR", "DATA", "PARTENER_ID", "BAZA", "TVA"], rez, len(rez), sum((r[4] + r[5] for r in rez), 0.0))


def plati_fara_factura(an):
    facturi = {(l["PARTENER_ID"], l["NR"]) for nume in ("FacturiVanzare", "FacturiAchizitie") for l in tabel(an, nume)}
    rez = [[p["DATA"], p["NR"], p["TRANZACTIE"], p["PARTENER_ID"], p["DOCUMENT"], num(p["SUMA"])]
           for p in tabel(an, "Plati") if (p["PARTENER_ID"], p["DOCUMENT"]) not in facturi]
    return (["DATA", "NR", "TRANZACTIE", "PARTENER_ID", "DOCUMENT", "SUMA"], rez, len(rez), sum((r[5] for r in rez), 0.0))


REGULI = [("001", "Note contabile neechilibrate (debit diferit de credit)", neechilibrate),
          ("002", "Solduri finale declarate diferite de cele recalculate", solduri_declarate),
          ("003", "Numere de factura repetate la acelasi partener", facturi_repetate),
          ("004", "Plati al caror document nu corespunde niciunei facturi", plati_fara_factura)]

if __name__ == "__main__":
    an = sys.argv[1]
    for vechi in glob.glob(os.path.join(an, "export-SAFT-ANOMALIE_*")):
        os.remove(vechi)
    sinteza = []
    for cod, descriere, regula in REGULI:
        coloane, randuri, nr, valoare = regula(an)
        if randuri:
            fisier = f"export-SAFT-ANOMALIE_{cod}-TRANZACTII.csv"
            scrie_csv(os.path.join(an, fisier), coloane, randuri)
            sinteza.append([cod, descriere, nr, round(valoare, 2), fisier])
    scrie_csv(os.path.join(an, "export-SAFT-SINTEZA_ANOMALII.csv"), ["COD", "ANOMALIE", "NR_TRANZACTII", "VALOARE", "FISIER_TRANZACTII"],
              sinteza)
