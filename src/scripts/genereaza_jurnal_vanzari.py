"""Jurnalul de vanzari: facturile, centralizatorul lunar si TVA-ul colectat prin taxare inversa.
Modul partajat (facturi, centralizator, importate de jurnalul de achizitii si de situatia TVA).
  genereaza_jurnal_vanzari.py FOLDER_AN
"""
import os
import sys

from parteneri_saft import luni, num, parteneri, tabel
from raport_html_utils import scrie_csv, scrie_raport


def facturi(an, tabel_facturi, tip_partener):
    """O intrare pe factura (partener, numar), cu liniile ei si sumele adunate."""
    p = parteneri(an, tip_partener)
    rez = {}
    for l in tabel(an, tabel_facturi):
        f = rez.setdefault((l["PARTENER_ID"], l["NR"], l["DATA"]), {
            "NR": l["NR"], "DATA": l["DATA"], "PARTENER_ID": l["PARTENER_ID"], "TRANZACTIE": l["TRANZACTIE"],
            "PARTENER": p.get(l["PARTENER_ID"], {}).get("DENUMIRE", l["PARTENER_ID"]), "CUI": p.get(l["PARTENER_ID"], {}).get("CUI", ""),
            "TARA": p.get(l["PARTENER_ID"], {}).get("TARA", ""), "BAZA": 0.0, "TVA": 0.0, "LINII": []})
        f["BAZA"] = round(f["BAZA"] + num(l["BAZA"]), 2)
        f["TVA"] = round(f["TVA"] + num(l["TVA"]), 2)
        f["LINII"].append(l)
    return sorted(rez.values(), key=lambda f: (f["DATA"], f["NR"]))


def centralizator(an, lista):
    rez = []
    for luna in luni(an):
        din_luna = [f for f in lista if f["DATA"][:7] == f"{luna[:4]}-{luna[4:]}"]
        baza = round(sum((f["BAZA"] for f in din_luna), 0.0), 2)
        tva = round(sum((f["TVA"] for f in din_luna), 0.0), 2)
        rez.append([luna, len(din_luna), baza, tva, round(baza + tva, 2)])
    return rez


def note_pe_tranzactie(an):
    rez = {}
    for n in tabel(an, "Note"):
        rez.setdefault(n["NR"], []).append(n)
    return rez


def taxare_inversa(an):
    """Facturile de achizitie a caror nota debiteaza 4426 si crediteaza 4427: TVA-ul autolichidat (creditul 4427)."""
    note = note_pe_tranzactie(an)
    rez = []
    for f in facturi(an, "FacturiAchizitie", "Furnizori"):
        linii = note.get(f["TRANZACTIE"], [])
        d4426 = sum((num(n["DEBIT"]) for n in linii if n["CONT"].startswith("4426")), 0.0)
        c4427 = round(sum((num(n["CREDIT"]) for n in linii if n["CONT"].startswith("4427")), 0.0), 2)
        if d4426 and c4427:
            rez.append([f["DATA"], f["NR"], f["PARTENER"], f["CUI"], f["BAZA"], c4427])
    return rez


def scrie_jurnal(an, nume, titlu, coloana, lista, extra=()):
    col = ["DATA", "NR", coloana, "CUI", "BAZA", "TVA", "TOTAL_CU_TVA_FACTURAT"]
    scrie_csv(os.path.join(an, f"export-SAFT-{nume}_FACTURI.csv"), col,
              [[f["DATA"], f["NR"], f["PARTENER"], f["CUI"], f["BAZA"], f["TVA"], round(f["BAZA"] + f["TVA"], 2)] for f in lista],
              total=col[4:])
    cen = centralizator(an, lista)
    colc = ["LUNA", "NR_FACTURI", "BAZA", "TVA", "TOTAL"]
    scrie_csv(os.path.join(an, f"export-SAFT-{nume}_CENTRALIZATOR.csv"), colc, cen, total=colc[1:])
    parteneri_total = {}
    for f in lista:
        parteneri_total[f["PARTENER"]] = round(parteneri_total.get(f["PARTENER"], 0.0) + f["BAZA"] + f["TVA"], 2)
    top = sorted(parteneri_total.items(), key=lambda x: -x[1])[:10]
    scrie_raport(os.path.join(an, f"raport-SAFT-{nume}.txt"), titlu, [
        f"Facturi: {len(lista)}; baza: {sum((f['BAZA'] for f in lista), 0.0):.2f}; TVA: {sum((f['TVA'] for f in lista), 0.0):.2f}",
        (colc, cen), f"Primii {len(top)} parteneri dupa valoarea facturata:", ([coloana, "TOTAL"], [list(x) for x in top])] + list(extra))


if __name__ == "__main__":
    an = sys.argv[1]
    inversa = taxare_inversa(an)
    scrie_jurnal(an, "VANZARI", "Raport de analiza vanzari", "CLIENT", facturi(an, "FacturiVanzare", "Clienti"),
                 [f"TVA colectat prin taxare inversa: {len(inversa)} facturi de achizitie, {sum((r[5] for r in inversa), 0.0):.2f}"])
    scrie_csv(os.path.join(an, "export-SAFT-VANZARI_TAXARE_INVERSA.csv"), ["DATA", "NR", "FURNIZOR", "CUI", "BAZA", "TVA_AUTOLICHIDAT"],
              inversa, total=["BAZA", "TVA_AUTOLICHIDAT"])
