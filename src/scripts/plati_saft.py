"""Plati si incasari, cashflow-ul conturilor de trezorerie si decontarile facturilor.
  plati_saft.py FOLDER_AN --parte plati|cashflow|decontari_clienti|decontari_furnizori
"""
import argparse
import os
from datetime import date

from parteneri_saft import luni, num, parteneri, tabel, tabel_luna
from raport_html_utils import scrie_csv, scrie_raport


def detalii(an):
    cl, fz = parteneri(an, "Clienti"), parteneri(an, "Furnizori")
    rez = []
    for p in sorted(tabel(an, "Plati"), key=lambda p: (p["DATA"], p["NR"])):
        partener = (cl if p["TIP_PARTENER"] == "C" else fz).get(p["PARTENER_ID"], {})
        rez.append([p["DATA"], p["NR"], p["METODA"], partener.get("DENUMIRE", p["PARTENER_ID"]), partener.get("CUI", ""),
                    "INCASARE" if p["TIP_PARTENER"] == "C" else "PLATA", num(p["SUMA"]), p["EXPLICATIE"], p["DOCUMENT"]])
    return rez


def plati(an):
    rez = detalii(an)
    col = ["DATA", "NR", "METODA", "PARTENER", "CUI", "TIP", "SUMA", "EXPLICATIE"]
    scrie_csv(os.path.join(an, "export-SAFT-PLATI_DETALII.csv"), col, [r[:8] for r in rez], total=["SUMA"])
    for tip, nume in (("INCASARE", "INCASARI"), ("PLATA", "PLATI")):
        scrie_csv(os.path.join(an, f"export-SAFT-PLATI_{nume}.csv"), col + ["DOCUMENT"], [r for r in rez if r[5] == tip], total=["SUMA"])
    centralizator = []
    for luna in luni(an):
        inc = round(sum((r[6] for r in rez if r[0][:7] == f"{luna[:4]}-{luna[4:]}" and r[5] == "INCASARE"), 0.0), 2)
        pl = round(sum((r[6] for r in rez if r[0][:7] == f"{luna[:4]}-{luna[4:]}" and r[5] == "PLATA"), 0.0), 2)
        centralizator.append([luna, inc, pl, round(inc - pl, 2)])
    col = ["LUNA", "INCASARI", "PLATI", "NET"]
    scrie_csv(os.path.join(an, "export-SAFT-PLATI_CENTRALIZATOR.csv"), col, centralizator, total=col[1:])
    scrie_raport(os.path.join(an, "raport-SAFT-PLATI.txt"), "Raport de analiza plati si incasari", [
        f"Incasari: {sum(1 for r in rez if r[5] == 'INCASARE')} documente, {sum(r[1] for r in centralizator):.2f}; "
        f"plati: {sum(1 for r in rez if r[5] == 'PLATA')} documente, {sum(r[2] for r in centralizator):.2f}",
        (col, centralizator)])


def cashflow(an):
    initial = {r["CONT"]: num(r["SID"]) - num(r["SIC"]) for r in tabel_luna(an, "Conturi") if r["CONT"][:2] in ("51", "53")}
    note = [n for n in tabel(an, "Note") if n["CONT"][:2] in ("51", "53")]
    sold, rez = dict(initial), []
    for luna in luni(an):
        prefix = f"{luna[:4]}-{luna[4:]}"
        for cont in sorted(set(initial) | {n["CONT"] for n in note}):
            intrari = round(sum((num(n["DEBIT"]) for n in note if n["CONT"] == cont and n["DATA"][:7] == prefix), 0.0), 2)
            iesiri = round(sum((num(n["CREDIT"]) for n in note if n["CONT"] == cont and n["DATA"][:7] == prefix), 0.0), 2)
            s0 = round(sold.get(cont, 0.0), 2)
            sold[cont] = round(s0 + intrari - iesiri, 2)
            rez.append([luna, cont, s0, intrari, iesiri, sold[cont]])
    scrie_csv(os.path.join(an, "export-SAFT-CASHFLOW.csv"), ["LUNA", "CONT", "SOLD_INITIAL", "INTRARI", "IESIRI", "SOLD_FINAL"],
              rez, total=["INTRARI", "IESIRI"])


def zile(d1, d2):
    return (date.fromisoformat(d2[:10]) - date.fromisoformat(d1[:10])).days


def decontari(an, tip):
    facturi_tabel, camp, partener_tip, data_col = (("FacturiVanzare", "CLIENT", "Clienti", "DATA_INCASARE") if tip == "clienti"
                                                   else ("FacturiAchizitie", "FURNIZOR", "Furnizori", "DATA_PLATA"))
    p = parteneri(an, partener_tip)
    facturi = {}
    for l in tabel(an, facturi_tabel):
        f = facturi.setdefault((l["PARTENER_ID"], l["NR"]), {"DATA": l["DATA"], "TOTAL": 0.0})
        f["TOTAL"] += num(l["BAZA"]) + num(l["TVA"])
    plati_doc = {}
    for pl in tabel(an, "Plati"):
        if pl["TIP_PARTENER"] == ("C" if tip == "clienti" else "F"):
            plati_doc.setdefault((pl["PARTENER_ID"], pl["DOCUMENT"]), []).append(pl)
    rez = []
    for (pid, nr), f in sorted(facturi.items(), key=lambda x: (x[1]["DATA"], x[0])):
        pp = plati_doc.get((pid, nr), [])
        suma = round(sum((num(x["SUMA"]) for x in pp), 0.0), 2)
        ultima = max((x["DATA"] for x in pp), default="")
        rez.append([p.get(pid, {}).get("DENUMIRE", pid), p.get(pid, {}).get("CUI", ""), nr, f["DATA"], round(f["TOTAL"], 2),
                    ultima, suma, zile(f["DATA"], ultima) if ultima else "", round(f["TOTAL"] - suma, 2)])
    col = [camp, "CUI", "NR_FACTURA", "DATA_FACTURA", "TOTAL_FACTURA", data_col, "SUMA", "ZILE", "REST"]
    scrie_csv(os.path.join(an, f"export-SAFT-DECONTARI_{tip.upper()}.csv"), col, rez, total=["TOTAL_FACTURA", "SUMA", "REST"])


if __name__ == "__main__":
    a = argparse.ArgumentParser()
    a.add_argument("an")
    a.add_argument("--parte", required=True, choices=["plati", "cashflow", "decontari_clienti", "decontari_furnizori"])
    arg = a.parse_args()
    if arg.parte == "plati":
        plati(arg.an)
    elif arg.parte == "cashflow":
        cashflow(arg.an)
    else:
        decontari(arg.an, arg.parte.split("_")[1])
