"""Fisierele Excel ale anului: un CUI_MODUL.xlsx pe modul, cu o foaie pentru fiecare export CSV al modulului.
  genereaza_excel.py FOLDER_AN --cui CUI
Cu EVNOVIA_FARA_EXCEL=1 nu se scrie niciun fisier.
"""
import argparse
import csv
import glob
import os

MODULE = [("Balante", ("BALANTA",)), ("RegistruJurnal", ("RJ",)), ("Clienti", ("CLIENTI", "DECONTARI_CLIENTI")),
          ("Furnizori", ("FURNIZORI", "DECONTARI_FURNIZORI")), ("Vanzari", ("VANZARI_",)), ("Cumparari", ("ACHIZITII_",)),
          ("PlatiIncasari", ("PLATI_", "CASHFLOW")), ("TVA", ("TVA_",)), ("Analize", ("MATERIALITATE", "SINTEZA_ANOMALII", "ANOMALIE_", "RISCURI"))]


def numar(v):
    try:
        return float(v)
    except ValueError:
        return None


if __name__ == "__main__":
    a = argparse.ArgumentParser()
    a.add_argument("an")
    a.add_argument("--cui", required=True)
    arg = a.parse_args()
    if os.environ.get("EVNOVIA_FARA_EXCEL") == "1":
        print("  Fisierele Excel nu se genereaza (optiunea Fara Excel)")
        raise SystemExit(0)
    import xlsxwriter
    exporturi = sorted(os.path.basename(f)[len("export-SAFT-"):-4] for f in glob.glob(os.path.join(arg.an, "export-SAFT-*.csv")))
    for modul, prefixe in MODULE:
        foi = [e for e in exporturi if e.startswith(prefixe)]
        if not foi:
            continue
        cale = os.path.join(arg.an, f"{arg.cui}_{modul}.xlsx")
        with xlsxwriter.Workbook(cale) as wb:
            for foaie in foi:
                ws = wb.add_worksheet(foaie[:31])
                with open(os.path.join(arg.an, f"export-SAFT-{foaie}.csv"), newline="", encoding="utf-8") as f:
                    for i, rand in enumerate(csv.reader(f)):
                        for j, v in enumerate(rand):
                            n = numar(v) if i > 0 and v != "" else None
                            ws.write_number(i, j, n) if n is not None else ws.write_string(i, j, v)
        print(f"  [OK] {os.path.basename(cale)}: {len(foi)} foi")
