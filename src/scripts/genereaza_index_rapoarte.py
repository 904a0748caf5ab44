"""Indexul rapoartelor: FOLDER/CUI_index_rapoarte.html cu legaturi la rapoartele si exporturile scrise.
  genereaza_index_rapoarte.py FOLDER --cui CUI --an YYYY
"""
import argparse
import html
import os

a = argparse.ArgumentParser()
a.add_argument("folder")
a.add_argument("--cui", required=True)
a.add_argument("--an", default="")
arg = a.parse_args()
e = html.escape
sectiuni = [("Procesare", sorted(f for f in os.listdir(arg.folder)
                                 if f.startswith(arg.cui + "_") and os.path.isfile(os.path.join(arg.folder, f))
                                 and not f.endswith("_index_rapoarte.html")))]
for d in sorted(os.listdir(arg.folder)):
    if d.startswith(arg.cui + "_date_") and os.path.isdir(os.path.join(arg.folder, d)):
        sectiuni.append((f"Anul {d[-4:]}", [f"{d}/{f}" for f in sorted(os.listdir(os.path.join(arg.folder, d)))
                                             if f.startswith(("export-SAFT-", "raport-SAFT-", arg.cui + "_"))]))
corp = "".join(f"<h2>{e(titlu)}</h2><ul>" + "".join(f"<li><a href='{e(f)}'>{e(f)}</a></li>" for f in fisiere) + "</ul>\n"
               for titlu, fisiere in sectiuni)
cale = os.path.join(arg.folder, f"{arg.cui}_index_rapoarte.html")
with open(cale, "w", encoding="utf-8") as f:
    f.write(f"<!DOCTYPE html><html><head><meta charset='utf-8'><title>Rapoarte SAF-T {e(arg.cui)}</title></head><body>"
            f"<h1>Rapoarte SAF-T {e(arg.cui)} {e(arg.an)}</h1>\n{corp}</body></html>\n")
print(f"  [OK] Index rapoarte: {cale} ({sum(len(f) for _, f in sectiuni)} fisiere)")
