"""Pagina "Informatii despre procesare": duratele pe etape din CSV-ul scris de DurateProcesare.
  genereaza_informatii_procesare.py CSV HTML --inceput T --sfarsit T --total SEC --versiune V --nebifate "A;B"
"""
import argparse
import csv
import html

a = argparse.ArgumentParser()
a.add_argument("csv")
a.add_argument("html")
for optiune in ("--inceput", "--sfarsit", "--total", "--versiune", "--nebifate"):
    a.add_argument(optiune, default="")
arg = a.parse_args()
with open(arg.csv, newline="", encoding="utf-8-sig") as f:
    randuri = list(csv.reader(f))
e = html.escape
tabel = "".join("<tr>" + "".join(f"<{'th' if i == 0 else 'td'}>{e(c)}</{'th' if i == 0 else 'td'}>" for c in r) + "</tr>\n"
                for i, r in enumerate(randuri))
nebifate = [m for m in arg.nebifate.split(";") if m]
with open(arg.html, "w", encoding="utf-8") as f:
    f.write(f"<!DOCTYPE html><html><head><meta charset='utf-8'><title>Informatii despre procesare</title></head><body>"
            f"<h1>Informatii despre procesare</h1><p>PRIRATIA Audit Manager SAFT v{e(arg.versiune)}</p>"
            f"<p>Inceput: {e(arg.inceput)}<br>Sfarsit: {e(arg.sfarsit)}<br>Durata totala: {e(arg.total)} s</p>"
            f"<p>Module nebifate: {e(', '.join(nebifate) or '-')}</p><table border='1'>\n{tabel}</table></body></html>\n")
print(f"  [OK] Informatii despre procesare: {arg.html}")
