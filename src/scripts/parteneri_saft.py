"""Modul partajat: citirea tabelelor extrase ale unui an (folderele lunare YYYYMM ale folderului
NNN_date_YYYY) si datele partenerilor. Rulat ca script: balanta clientilor sau a furnizorilor.
  parteneri_saft.py FOLDER_AN --tip clienti|furnizori
"""
import argparse
import csv
import os

from raport_html_utils import scrie_csv, scrie_raport


def luni(an):
    return sorted(d for d in os.listdir(an) if len(d) == 6 and d.isdigit() and os.path.isdir(os.path.join(an, d)))


def citeste(cale):
    if not os.path.exists(cale):
        return []
    with open(cale, newline="", encoding="utf-8-sig") as f:
        return list(csv.DictReader(f))


def tabel(an, nume):
    """Randurile tabelului din toate lunile anului, in ordinea lunilor."""
    return [r for luna in luni(an) for r in citeste(os.path.join(an, luna, nume + ".csv"))]


def tabel_luna(an, nume, ultima=False):
    """Randurile tabelului din prima (sau ultima) luna care il are."""
    for luna in (reversed(luni(an)) if ultima else luni(an)):
        randuri = citeste(os.path.join(an, luna, nume + ".csv"))
        if randuri:
            return randuri
    return []


def num(v):
    try:
        return float(v or 0)
    except ValueError:
        return 0.0


def rulaje(an):
    """CONT -> (rulaj debitor, rulaj creditor) din notele contabile ale anului."""
    rez = {}
    for n in tabel(an, "Note"):
        d, c = rez.get(n["CONT"], (0.0, 0.0))
        rez[n["CONT"]] = (d + num(n["DEBIT"]), c + num(n["CREDIT"]))
    return rez


def parteneri(an, tip):
    """ID -> randul partenerului (Clienti sau Furnizori), din toate lunile."""
    return {r["ID"]: r for r in tabel(an, tip)}


def sold_net(debit, credit):
    net = round(debit - credit, 2)
    return (net, 0.0) if net >= 0 else (0.0, -net)


def balanta_parteneri(an, tip):
    nume_tabel, camp, coloana = ("Clienti", "CLIENT_ID", "CLIENT") if tip == "clienti" else ("Furnizori", "FURNIZOR_ID", "FURNIZOR")
    initial = {r["ID"]: r for r in tabel_luna(an, nume_tabel)}
    final = {r["ID"]: r for r in tabel_luna(an, nume_tabel, ultima=True)}
    rulaje = {}
    for n in tabel(an, "Note"):
        if n[camp]:
            d, c = rulaje.get(n[camp], (0.0, 0.0))
            rulaje[n[camp]] = (d + num(n["DEBIT"]), c + num(n["CREDIT"]))
    randuri = []
    for pid in sorted(set(initial) | set(final) | set(rulaje)):
        p = final.get(pid) or initial.get(pid)
        i = initial.get(pid, {})
        f = final.get(pid, {})
        rd, rc = rulaje.get(pid, (0.0, 0.0))
        randuri.append([p["DENUMIRE"] if p else pid, p["CUI"] if p else "", p["CONT"] if p else "",
                        num(i.get("SID")), num(i.get("SIC")), round(rd, 2), round(rc, 2), num(f.get("SFD")), num(f.get("SFC"))])
    return coloana, randuri


def main():
    a = argparse.ArgumentParser()
    a.add_argument("an")
    a.add_argument("--tip", choices=["clienti", "furnizori"], required=True)
    arg = a.parse_args()
    coloana, randuri = balanta_parteneri(arg.an, arg.tip)
    col = [coloana, "CUI", "CONT", "SID", "SIC", "RULAJ_DEBIT", "RULAJ_CREDIT", "SFD", "SFC"]
    nume = arg.tip.upper()
    scrie_csv(os.path.join(arg.an, f"export-SAFT-{nume}.csv"), col, randuri, total=col[3:])
    sold = lambda r: r[7] - r[8]
    top = sorted(randuri, key=lambda r: -abs(sold(r)))[:10]
    scrie_raport(os.path.join(arg.an, f"raport-SAFT-{nume}.txt"), f"Raport de analiza {arg.tip}", [
        f"Numar {arg.tip}: {len(randuri)}; cu sold final debitor: {sum(1 for r in randuri if sold(r) > 0)}; "
        f"cu sold final creditor: {sum(1 for r in randuri if sold(r) < 0)}",
        f"Rulaj debitor total: {sum(r[5] for r in randuri):.2f}; rulaj creditor total: {sum(r[6] for r in randuri):.2f}; "
        f"sold final net total: {sum(sold(r) for r in randuri):.2f}",
        f"Primii {len(top)} {arg.tip} dupa soldul final:",
        ([coloana, "CUI", "SOLD_FINAL"], [[r[0], r[1], round(sold(r), 2)] for r in top])])


if __name__ == "__main__":
    main()
