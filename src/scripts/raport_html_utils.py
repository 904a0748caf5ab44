"""Modul partajat pentru scrierea rezultatelor: CSV cu randul TOTAL, raport text cu tabele ASCII
(antet, linie de liniute, randuri - forma pe care o citeste TextToRtf) si pagina HTML."""
import csv
import html
import os


def fmt(v):
    if isinstance(v, float):
        return f"{v:.2f}"
    return "" if v is None else str(v)


def scrie_csv(cale, coloane, randuri, total=()):
    """Scrie randurile (liste in ordinea coloanelor); coloanele din total se aduna intr-un rand TOTAL."""
    with open(cale, "w", newline="", encoding="utf-8") as f:
        w = csv.writer(f)
        w.writerow(coloane)
        for r in randuri:
            w.writerow([fmt(v) for v in r])
        if total and randuri:
            w.writerow(["TOTAL"] + [fmt(round(sum(r[i] or 0.0 for r in randuri), 2)) if coloane[i] in total else ""
                                    for i in range(1, len(coloane))])
    scrie_html(os.path.splitext(cale)[0] + ".html", os.path.basename(cale), coloane, randuri)
    print(f"  [OK] {os.path.basename(cale)}: {len(randuri)} randuri")


def tabel_text(coloane, randuri):
    """Tabel ASCII: coloanele aliniate la dreapta (TextToRtf imparte randurile la capatul fiecarui antet),
    separate prin trei spatii."""
    celule = [[fmt(v) for v in r] for r in randuri]
    lat = [max([len(c)] + [len(r[i]) for r in celule]) for i, c in enumerate(coloane)]
    linie = lambda r: "   ".join(v.rjust(lat[i]) for i, v in enumerate(r))
    return "\n".join([linie(coloane), "-" * max(10, sum(lat) + 3 * (len(lat) - 1))] + [linie(r) for r in celule])


def scrie_raport(cale, titlu, blocuri):
    """Blocuri: texte sau perechi (coloane, randuri) scrise ca tabele; o linie goala intre ele."""
    parti = [titlu, "=" * len(titlu)]
    for b in blocuri:
        parti += ["", tabel_text(*b) if isinstance(b, tuple) else b]
    with open(cale, "w", encoding="utf-8") as f:
        f.write("\n".join(parti) + "\n")
    print(f"  [OK] {os.path.basename(cale)}")


def scrie_html(cale, titlu, coloane, randuri):
    cap = "".join(f"<th>{html.escape(c)}</th>" for c in coloane)
    corp = "".join("<tr>" + "".join(f"<td>{html.escape(fmt(v))}</td>" for v in r) + "</tr>\n" for r in randuri)
    with open(cale, "w", encoding="utf-8") as f:
        f.write(f"<!DOCTYPE html><html><head><meta charset='utf-8'><title>{html.escape(titlu)}</title></head>"
                f"<body><h1>{html.escape(titlu)}</h1><table border='1'><tr>{cap}</tr>\n{corp}</table></body></html>\n")
