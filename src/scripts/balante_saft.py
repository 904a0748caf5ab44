"""Balanta de verificare a anului si verificarea soldurilor finale declarate.
  balante_saft.py FOLDER_AN
Soldurile initiale vin din Conturi-ul primei luni, rulajele din notele contabile ale anului,
soldurile finale declarate din Conturi-ul ultimei luni care il are.
"""
import os
import sys

from parteneri_saft import num, rulaje as rulaje_an, sold_net, tabel_luna
from raport_html_utils import scrie_csv


def balanta(an):
    initial = {r["CONT"]: r for r in tabel_luna(an, "Conturi")}
    declarat = {r["CONT"]: r for r in tabel_luna(an, "Conturi", ultima=True)}
    rulaje = rulaje_an(an)
    bal, extra = [], []
    for cont in sorted(set(initial) | set(declarat) | set(rulaje)):
        i = initial.get(cont, {})
        den = (declarat.get(cont) or i).get("DENUMIRE", "")
        sid, sic = num(i.get("SID")), num(i.get("SIC"))
        rd, rc = (round(x, 2) for x in rulaje.get(cont, (0.0, 0.0)))
        sfd, sfc = sold_net(sid + rd, sic + rc)
        bal.append([cont, den, sid, sic, rd, rc, sfd, sfc])
        d = declarat.get(cont, {})
        declarat_net = round(num(d.get("SFD")) - num(d.get("SFC")), 2)
        recalculat = round(sfd - sfc, 2)
        extra.append([cont, den, declarat_net, recalculat, round(declarat_net - recalculat, 2)])
    return bal, extra


if __name__ == "__main__":
    an = sys.argv[1]
    bal, extra = balanta(an)
    col = ["CONT", "DENUMIRE", "SID", "SIC", "RULAJ_DEBIT", "RULAJ_CREDIT", "SFD", "SFC"]
    scrie_csv(os.path.join(an, "export-SAFT-BALANTA.csv"), col, bal, total=col[2:])
    col = ["CONT", "DENUMIRE", "SOLD_FINAL_NET_DECLARAT", "SOLD_FINAL_NET_RECALCULAT", "DIFERENTA_SOLD_FINAL"]
    scrie_csv(os.path.join(an, "export-SAFT-BALANTA_EXTRA.csv"), col, extra, total=col[2:])
