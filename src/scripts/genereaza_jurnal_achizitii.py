"""Jurnalul de achizitii: facturile si centralizatorul lunar. Modul partajat (importat de situatia TVA).
  genereaza_jurnal_achizitii.py FOLDER_AN
"""
import sys

from genereaza_jurnal_vanzari import facturi, scrie_jurnal


def facturi_achizitie(an):
    return facturi(an, "FacturiAchizitie", "Furnizori")


if __name__ == "__main__":
    an = sys.argv[1]
    scrie_jurnal(an, "ACHIZITII", "Raport de analiza achizitii", "FURNIZOR", facturi_achizitie(an))
