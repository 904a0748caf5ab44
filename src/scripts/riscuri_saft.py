"""Riscurile de audit ale anului, pe zone, din fisierele scrise de celelalte module.
  riscuri_saft.py FOLDER_AN --prag PRAG
NIVEL: RIDICAT peste prag, MEDIU peste jumatatea lui, altfel SCAZUT (cu pragul 0, orice valoare nenula e RIDICAT).
"""
import argparse
import os

from parteneri_saft import citeste, num
from raport_html_utils import scrie_csv


def randuri(an, nume):
    return [r for r in citeste(os.path.join(an, f"export-SAFT-{nume}.csv")) if next(iter(r.values()), "") != "TOTAL"]


def exista(an, *nume):
    return all(os.path.exists(os.path.join(an, f"export-SAFT-{n}.csv")) for n in nume)


if __name__ == "__main__":
    a = argparse.ArgumentParser()
    a.add_argument("an")
    a.add_argument("--prag", type=float, default=0.0)
    arg = a.parse_args()
    an, zone = arg.an, []
    if exista(an, "BALANTA_EXTRA"):
        zone.append(("Balante", "Diferente intre soldurile finale declarate si recalculate",
                     sum((abs(num(r["DIFERENTA_SOLD_FINAL"])) for r in randuri(an, "BALANTA_EXTRA")), 0.0)))
    if exista(an, "RJ"):
        note = {r["NR"]: abs(num(r["DIFERENTA_NOTA"])) for r in randuri(an, "RJ")}
        zone.append(("Registru jurnal", "Diferente debit - credit ale notelor contabile", sum(note.values(), 0.0)))
    if exista(an, "TVA_VERIF"):
        zone.append(("TVA", "Diferente intre facturi si contabilitate", sum((abs(num(r["DIFERENTA"])) for r in randuri(an, "TVA_VERIF")), 0.0)))
    if exista(an, "DECONTARI_CLIENTI", "DECONTARI_FURNIZORI"):
        zone.append(("Decontari", "Rest de incasat / de plata al facturilor fara nicio plata",
                     sum((num(r["REST"]) for n in ("DECONTARI_CLIENTI", "DECONTARI_FURNIZORI") for r in randuri(an, n) if num(r["SUMA"]) == 0), 0.0)))
    if exista(an, "SINTEZA_ANOMALII"):
        zone.append(("Anomalii", "Valoarea tranzactiilor cu anomalii", sum((num(r["VALOARE"]) for r in randuri(an, "SINTEZA_ANOMALII")), 0.0)))
    nivel = lambda v: "RIDICAT" if v > arg.prag else ("MEDIU" if v > arg.prag / 2 else "SCAZUT")
    scrie_csv(os.path.join(an, "export-SAFT-RISCURI.csv"), ["ZONA", "INDICATOR", "VALOARE", "PRAG", "NIVEL"],
              [[z, i, round(v, 2), round(arg.prag, 2), nivel(round(v, 2))] for z, i, v in zone])
