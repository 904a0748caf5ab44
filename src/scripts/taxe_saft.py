"""Situatia TVA, declaratiile simulate (D300, D390) si verificarile TVA ale anului.
  taxe_saft.py FOLDER_AN --parte situatie|declaratii|verificari
"""
import argparse
import os

from genereaza_jurnal_achizitii import facturi_achizitie
from genereaza_jurnal_vanzari import facturi, note_pe_tranzactie, taxare_inversa
from parteneri_saft import num, tabel
from raport_html_utils import scrie_csv, scrie_raport

UE = {"AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "EL", "ES", "FI", "FR", "GR", "HR", "HU", "IE", "IT",
      "LT", "LU", "LV", "MT", "NL", "PL", "PT", "SE", "SI", "SK"}


def operatii(an):
    """Facturile de vanzare (COLECTAT) si de achizitie (DEDUCTIBIL), cu zona, regimul si exigibilitatea lor."""
    note = note_pe_tranzactie(an)
    inversa = {(r[1], r[0]) for r in taxare_inversa(an)}
    rez = []
    for tip, lista in (("COLECTAT", facturi(an, "FacturiVanzare", "Clienti")), ("DEDUCTIBIL", facturi_achizitie(an))):
        for f in lista:
            tara = (f["TARA"] or "RO").upper()
            f.update(TIP=tip, ZONA="RO" if tara == "RO" else ("UE" if tara in UE else "NON-UE"),
                     REGIM="TAXARE INVERSA" if tip == "DEDUCTIBIL" and (f["NR"], f["DATA"]) in inversa else ("SCUTIT" if f["TVA"] == 0 else "TAXABIL"),
                     NOTE_4428=[n for n in note.get(f["TRANZACTIE"], []) if n["CONT"].startswith("4428")])
            f["EXIGIBILITATE"] = "LA INCASARE" if f["NOTE_4428"] else "NORMALA"
            rez.append(f)
    return rez


def situatie(an):
    coduri = {c["COD_TVA"]: c for c in tabel(an, "CoduriTVA")}
    grupe, detalii = {}, []
    for f in operatii(an):
        for l in f["LINII"]:
            if not l["COD_TVA"]:
                continue
            g = grupe.setdefault((f["TIP"], l["COD_TVA"]), [f["TIP"], l["COD_TVA"], coduri.get(l["COD_TVA"], {}).get("DENUMIRE", ""), l["COTA"], 0.0, 0.0, set()])
            g[4] = round(g[4] + num(l["BAZA"]), 2)
            g[5] = round(g[5] + num(l["TVA"]), 2)
            g[6].add((f["NR"], f["DATA"]))
            detalii.append([f["TIP"], f["DATA"], f["NR"], f["PARTENER"], f["CUI"], l["COD_TVA"], l["COTA"], num(l["BAZA"]), num(l["TVA"])])
    rez = [g[:6] + [len(g[6])] for _, g in sorted(grupe.items())]
    col = ["TIP", "COD_TVA", "DENUMIRE", "COTA", "BAZA", "TVA", "NR_DOCUMENTE"]
    scrie_csv(os.path.join(an, "export-SAFT-TVA_1.csv"), col, rez, total=["BAZA", "TVA"])
    scrie_csv(os.path.join(an, "export-SAFT-TVA_2.csv"), ["TIP", "DATA", "NR", "PARTENER", "CUI", "COD_TVA", "COTA", "BAZA", "TVA"],
              detalii, total=["BAZA", "TVA"])
    total = lambda tip, i: round(sum((r[i] for r in rez if r[0] == tip), 0.0), 2)
    scrie_raport(os.path.join(an, "raport-SAFT-TVA.txt"), "Raport de analiza TVA", [
        f"TVA colectat pe facturi: {total('COLECTAT', 5):.2f} (baza {total('COLECTAT', 4):.2f}); "
        f"TVA deductibil pe facturi: {total('DEDUCTIBIL', 5):.2f} (baza {total('DEDUCTIBIL', 4):.2f})",
        (col, rez)])


def d300(ops, inversa):
    """Colectat: facturile exigibile si TVA-ul autolichidat; deductibil: facturile de achizitie."""
    randuri = []
    vanzari = [f for f in ops if f["TIP"] == "COLECTAT" and f["EXIGIBILITATE"] == "NORMALA"]
    for cota in sorted({l["COTA"] for f in vanzari for l in f["LINII"] if num(l["COTA"]) > 0}, key=num):
        linii = [l for f in vanzari for l in f["LINII"] if l["COTA"] == cota]
        randuri.append([f"Livrari taxabile cota {cota}%", sum((num(l["BAZA"]) for l in linii), 0.0), sum((num(l["TVA"]) for l in linii), 0.0)])
    randuri.append(["Livrari scutite sau cu cota 0", sum((f["BAZA"] for f in vanzari if f["TVA"] == 0), 0.0), 0.0])
    randuri.append(["Achizitii cu taxare inversa (TVA colectat)", sum((r[4] for r in inversa), 0.0), sum((r[5] for r in inversa), 0.0)])
    colectat = sum((r[2] for r in randuri), 0.0)
    randuri.append(["Total TVA colectat", sum((r[1] for r in randuri), 0.0), colectat])
    achizitii = [l for f in ops if f["TIP"] == "DEDUCTIBIL" for l in f["LINII"]]
    deductibil = 0.0
    for cota in sorted({l["COTA"] for l in achizitii if num(l["COTA"]) > 0}, key=num):
        linii = [l for l in achizitii if l["COTA"] == cota]
        tva = sum((num(l["TVA"]) for l in linii), 0.0)
        deductibil += tva
        randuri.append([f"Achizitii taxabile cota {cota}% (TVA deductibil)", sum((num(l["BAZA"]) for l in linii), 0.0), tva])
    randuri.append(["Total TVA deductibil", sum((num(l["BAZA"]) for l in achizitii), 0.0), deductibil])
    diferenta = round(colectat - deductibil, 2)
    randuri.append(["TVA de plata" if diferenta >= 0 else "TVA de recuperat", 0.0, abs(diferenta)])
    return [[i + 1, r[0], round(r[1], 2), round(r[2], 2)] for i, r in enumerate(randuri)]


def declaratii(an):
    ops = operatii(an)
    scrie_csv(os.path.join(an, "export-SAFT-TVA_D300.csv"), ["RAND", "DENUMIRE", "BAZA", "TVA"], d300(ops, taxare_inversa(an)))
    col = ["TIP", "DATA", "NR", "PARTENER", "CUI", "TARA", "ZONA", "REGIM", "EXIGIBILITATE", "BAZA", "TVA"]
    scrie_csv(os.path.join(an, "export-SAFT-TVA_OPERATII.csv"), col, [[f[c] for c in col] for f in ops], total=["BAZA", "TVA"])
    zone = {}
    for f in ops:
        z = zone.setdefault((f["TIP"], f["ZONA"], f["REGIM"]), [f["TIP"], f["ZONA"], f["REGIM"], 0, 0.0, 0.0])
        z[3] += 1
        z[4] = round(z[4] + f["BAZA"], 2)
        z[5] = round(z[5] + f["TVA"], 2)
    scrie_csv(os.path.join(an, "export-SAFT-TVA_ZONE.csv"), ["TIP", "ZONA", "REGIM", "NR_FACTURI", "BAZA", "TVA"],
              [z for _, z in sorted(zone.items())], total=["NR_FACTURI", "BAZA", "TVA"])
    d390 = {}
    for f in ops:
        if f["ZONA"] == "UE":
            r = d390.setdefault((f["TIP"], f["PARTENER_ID"]), ["L" if f["TIP"] == "COLECTAT" else "A", f["TARA"], f["CUI"], f["PARTENER"], 0.0])
            r[4] = round(r[4] + f["BAZA"], 2)
    scrie_csv(os.path.join(an, "export-SAFT-TVA_D390.csv"), ["TIP", "TARA", "COD_TVA_PARTENER", "PARTENER", "BAZA"],
              [r for _, r in sorted(d390.items())], total=["BAZA"])


def verificari(an):
    ops = operatii(an)
    note = tabel(an, "Note")
    rulaj = lambda prefix, camp: round(sum((num(n[camp]) for n in note if n["CONT"].startswith(prefix)), 0.0), 2)
    colectat = round(sum((f["TVA"] for f in ops if f["TIP"] == "COLECTAT" and f["EXIGIBILITATE"] == "NORMALA"), 0.0)
                     + sum((r[5] for r in taxare_inversa(an)), 0.0), 2)
    verif = [["TVA colectat exigibil pe facturi (inclusiv taxare inversa) / rulaj creditor 4427", colectat, rulaj("4427", "CREDIT")],
             ["TVA deductibil pe facturi / rulaj debitor 4426", round(sum((f["TVA"] for f in ops if f["TIP"] == "DEDUCTIBIL"), 0.0), 2), rulaj("4426", "DEBIT")],
             ["Baza vanzarilor pe facturi / rulaj creditor clasa 70", round(sum((f["BAZA"] for f in ops if f["TIP"] == "COLECTAT"), 0.0), 2), rulaj("70", "CREDIT")]]
    scrie_csv(os.path.join(an, "export-SAFT-TVA_VERIF.csv"), ["VERIFICARE", "VALOARE_FACTURI", "VALOARE_CONTABILA", "DIFERENTA"],
              [v + [round(v[1] - v[2], 2)] for v in verif])
    sold, exig = 0.0, []
    for n in sorted((n for n in note if n["CONT"].startswith("4428")), key=lambda n: (n["DATA"], n["NR"])):
        sold = round(sold + num(n["CREDIT"]) - num(n["DEBIT"]), 2)
        exig.append([n["DATA"], n["NR"], n["EXPLICATIE"], num(n["DEBIT"]), num(n["CREDIT"]), sold])
    scrie_csv(os.path.join(an, "export-SAFT-TVA_EXIG.csv"), ["DATA", "NR", "EXPLICATIE", "DEBIT", "CREDIT", "SOLD"], exig, total=["DEBIT", "CREDIT"])
    scrie_csv(os.path.join(an, "export-SAFT-TVA_EXIG_FACTURI.csv"), ["TIP", "DATA", "NR", "PARTENER", "CUI", "BAZA", "TVA_NEEXIGIBIL"],
              [[f["TIP"], f["DATA"], f["NR"], f["PARTENER"], f["CUI"], f["BAZA"],
                round(abs(sum((num(n["CREDIT"]) - num(n["DEBIT"]) for n in f["NOTE_4428"]), 0.0)), 2)] for f in ops if f["NOTE_4428"]],
              total=["BAZA", "TVA_NEEXIGIBIL"])
    coduri = {c["COD_TVA"] for c in tabel(an, "CoduriTVA")}
    anomalii = []
    for f in ops:
        for l in f["LINII"]:
            if l["COD_TVA"] and l["COD_TVA"] not in coduri:
                anomalii.append([l["COD_TVA"], "cod TVA inexistent in tabela de coduri", f["TIP"], f["DATA"], f["NR"], num(l["BAZA"]), num(l["TVA"])])
            elif abs(num(l["BAZA"]) * num(l["COTA"]) / 100 - num(l["TVA"])) > 1:
                anomalii.append([l["COD_TVA"], f"TVA diferit de baza x cota ({num(l['BAZA']) * num(l['COTA']) / 100:.2f})",
                                 f["TIP"], f["DATA"], f["NR"], num(l["BAZA"]), num(l["TVA"])])
    scrie_csv(os.path.join(an, "export-SAFT-TVA_ANOMALII.csv"), ["COD_TVA", "PROBLEMA", "TIP", "DATA", "NR", "BAZA", "TVA"], anomalii)


if __name__ == "__main__":
    a = argparse.ArgumentParser()
    a.add_argument("an")
    a.add_argument("--parte", required=True, choices=["situatie", "declaratii", "verificari"])
    arg = a.parse_args()
    {"situatie": situatie, "declaratii": declaratii, "verificari": verificari}[arg.parte](arg.an)
