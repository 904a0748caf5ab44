"""Extragerea SAF-T (D406).
  extrage_saft.py pdf FOLDER FOLDER_XML          fisierele XML atasate PDF-urilor din FOLDER
  extrage_saft.py xml FOLDER CUI XML [XML ...]   tabelele fiecarui XML in FOLDER/CUI_date_YYYY/YYYYMM,
                                                 jurnalul in FOLDER/CUI_log_extragere.json
  extrage_saft.py split FOLDER_LUNA --luni 03,04 randurile datate mutate in folderele lunilor lor
XML-ul se citeste dupa numele locale, deci orice prefix de spatiu de nume e acceptat.
"""
import calendar
import csv
import json
import os
import re
import shutil
import sys
import zlib
import xml.etree.ElementTree as ET

TABELE = {
    "SelectionCriteria": ["SelectionStartDate", "SelectionEndDate", "PeriodStart", "PeriodStartYear", "PeriodEnd", "PeriodEndYear"],
    "Conturi": ["CONT", "DENUMIRE", "TIP", "SID", "SIC", "SFD", "SFC"],
    "Clienti": ["ID", "CUI", "DENUMIRE", "TARA", "CONT", "SID", "SIC", "SFD", "SFC"],
    "Furnizori": ["ID", "CUI", "DENUMIRE", "TARA", "CONT", "SID", "SIC", "SFD", "SFC"],
    "CoduriTVA": ["TIP", "COD_TVA", "DENUMIRE", "COTA"],
    "Note": ["JURNAL", "NR", "DATA", "EXPLICATIE", "CONT", "DEBIT", "CREDIT", "CLIENT_ID", "FURNIZOR_ID", "DOCUMENT", "COD_TVA", "TVA"],
    "FacturiVanzare": ["NR", "DATA", "TIP", "PARTENER_ID", "TRANZACTIE", "COD_TVA", "COTA", "BAZA", "TVA", "MONEDA", "CURS_VALUTAR"],
    "FacturiAchizitie": ["NR", "DATA", "TIP", "PARTENER_ID", "TRANZACTIE", "COD_TVA", "COTA", "BAZA", "TVA", "MONEDA", "CURS_VALUTAR"],
    "Plati": ["NR", "DATA", "METODA", "EXPLICATIE", "TRANZACTIE", "DOCUMENT", "CONT", "PARTENER_ID", "TIP_PARTENER", "SENS", "SUMA"],
}
DATATE = ["Note", "FacturiVanzare", "FacturiAchizitie", "Plati"]


def nume(el):
    return el.tag.rsplit("}", 1)[-1]


def copii(el, n):
    return [c for c in el if nume(c) == n] if el is not None else []


def copil(el, *cale):
    for n in cale:
        el = next(iter(copii(el, n)), None)
    return el


def cauta(el, n):
    return next((c for c in el.iter() if nume(c) == n), None) if el is not None else None


def text(el, *cale):
    el = copil(el, *cale)
    return (el.text or "").strip() if el is not None else ""


def suma(el, *cale):
    return text(el, *cale, "Amount")


def sold(el):
    return [text(el, x) for x in ("OpeningDebitBalance", "OpeningCreditBalance", "ClosingDebitBalance", "ClosingCreditBalance")]


def partener(el, tip):
    companie = copil(el, "CompanyStructure")
    return [text(el, tip + "ID"), text(companie, "RegistrationNumber"), text(companie, "Name"),
            text(cauta(el, "Address"), "Country"), text(el, "AccountID")] + sold(el)


def tabele(radacina):
    """Tabelele unui fisier; lipsa = tabelele al caror element nu exista in fisier."""
    t, lipsa = {}, []
    sc = copil(radacina, "Header", "SelectionCriteria")
    t["SelectionCriteria"] = [[text(sc, c) for c in TABELE["SelectionCriteria"]]] if sc is not None else None
    mf = copil(radacina, "MasterFiles")
    gl = copil(mf, "GeneralLedgerAccounts")
    t["Conturi"] = None if gl is None else [[text(a, "AccountID"), text(a, "AccountDescription"), text(a, "AccountType")] + sold(a)
                                            for a in copii(gl, "Account")]
    for tabel, grup, tip in (("Clienti", "Customers", "Customer"), ("Furnizori", "Suppliers", "Supplier")):
        g = copil(mf, grup)
        t[tabel] = None if g is None else [partener(p, tip) for p in copii(g, tip)]
    tt = copil(mf, "TaxTable")
    t["CoduriTVA"] = None if tt is None else [[text(e, "TaxType"), text(d, "TaxCode"), text(d, "Description"), text(d, "TaxPercentage")]
                                              for e in copii(tt, "TaxTableEntry") for d in copii(e, "TaxCodeDetails")]
    gle = copil(radacina, "GeneralLedgerEntries")
    t["Note"] = None if gle is None else [
        [text(j, "JournalID"), text(tr, "TransactionID"), text(tr, "TransactionDate"), text(l, "Description") or text(tr, "Description"),
         text(l, "AccountID"), suma(l, "DebitAmount"), suma(l, "CreditAmount"), text(l, "CustomerID"), text(l, "SupplierID"),
         text(l, "SourceDocumentID"), text(l, "TaxInformation", "TaxCode"), suma(l, "TaxInformation", "TaxAmount")]
        for j in copii(gle, "Journal") for tr in copii(j, "Transaction") for l in copii(tr, "Line")]
    sd = copil(radacina, "SourceDocuments")
    for tabel, grup, info in (("FacturiVanzare", "SalesInvoices", "CustomerID"), ("FacturiAchizitie", "PurchaseInvoices", "SupplierID")):
        g = copil(sd, grup)
        t[tabel] = None if g is None else [
            [text(f, "InvoiceNo"), text(f, "InvoiceDate"), text(f, "InvoiceType"), text(cauta(f, info)),
             text(f, "TransactionID"), text(l, "TaxInformation", "TaxCode"), text(l, "TaxInformation", "TaxPercentage"),
             suma(l, "InvoiceLineAmount"), suma(l, "TaxInformation", "TaxAmount"), text(l, "InvoiceLineAmount", "CurrencyCode"),
             text(l, "InvoiceLineAmount", "ExchangeRate")]
            for f in copii(g, "Invoice") for l in copii(f, "Line")]
    g = copil(sd, "Payments")
    t["Plati"] = None if g is None else [
        [text(p, "PaymentRefNo"), text(p, "TransactionDate"), text(p, "PaymentMethod"), text(p, "Description"), text(p, "TransactionID"),
         text(l, "SourceDocumentID"), text(l, "AccountID"), text(l, "CustomerID") or text(l, "SupplierID"),
         "C" if text(l, "CustomerID") else ("F" if text(l, "SupplierID") else ""), text(l, "DebitCreditIndicator"), suma(l, "PaymentLineAmount")]
        for p in copii(g, "Payment") for l in copii(p, "PaymentLine")]
    for n in TABELE:
        if t[n] is None:
            lipsa.append(n)
            t[n] = []
    return t, lipsa


def luna_fisier(sc):
    start, an, luna = sc[0], sc[3], sc[2]
    if re.match(r"^\d{4}-\d{2}", start):
        return start[:4] + start[5:7]
    if an.isdigit() and luna.isdigit():
        return f"{an}{int(luna):02d}"
    return None


def adauga(folder, tabel, randuri, coloane):
    cale = os.path.join(folder, tabel + ".csv")
    nou = not os.path.exists(cale)
    with open(cale, "a", newline="", encoding="utf-8") as f:
        w = csv.writer(f)
        if nou:
            w.writerow(coloane)
        w.writerows(randuri)


def extrage_xml(folder, cui, fisiere):
    jurnal, golite = [], set()
    for cale in fisiere:
        intrare = {"fisier_xml": os.path.basename(cale), "status": "EROARE", "eroare": "", "avertisment_excel": "",
                   "nr_tabele_asteptate": len(TABELE), "nr_tabele_scrise": 0, "tabele_lipsa": []}
        jurnal.append(intrare)
        try:
            radacina = ET.parse(cale).getroot()
            if nume(radacina) != "AuditFile":
                raise ValueError("nu este un fisier SAF-T (D406): radacina " + nume(radacina))
            t, lipsa = tabele(radacina)
            luna = luna_fisier(t["SelectionCriteria"][0]) if t["SelectionCriteria"] else None
            if luna is None:
                raise ValueError("perioada fisierului (SelectionCriteria) lipseste")
            dest = os.path.join(folder, f"{cui}_date_{luna[:4]}", luna)
            # A month folder is emptied the first time this run writes it; later segments add to it.
            if dest not in golite:
                shutil.rmtree(dest, ignore_errors=True)
                os.makedirs(dest)
                golite.add(dest)
            for n, coloane in TABELE.items():
                if n == "SelectionCriteria":
                    with open(os.path.join(dest, n + ".csv"), "w", newline="", encoding="utf-8") as f:
                        csv.writer(f).writerows([coloane] + t[n])
                elif n not in lipsa:
                    adauga(dest, n, t[n], coloane)
            intrare.update(status="OK", nr_tabele_scrise=len(TABELE) - len(lipsa), tabele_lipsa=lipsa)
            print(f"  [OK] {os.path.basename(cale)} -> {luna} ({len(TABELE) - len(lipsa)} tabele)")
        except Exception as ex:
            intrare["eroare"] = str(ex)
            print(f"  EROARE {os.path.basename(cale)}: {ex}")
    with open(os.path.join(folder, f"{cui}_log_extragere.json"), "w", encoding="utf-8") as f:
        json.dump(jurnal, f, ensure_ascii=False, indent=1)


def extrage_pdf(folder, folder_xml):
    os.makedirs(folder_xml, exist_ok=True)
    for fisier in sorted(os.listdir(folder)):
        if not fisier.lower().endswith(".pdf"):
            continue
        date = open(os.path.join(folder, fisier), "rb").read()
        nr = 0
        for m in re.finditer(rb"\d+\s+\d+\s+obj\s*(<<.*?>>)\s*stream\r?\n", date, re.S):
            dic = m.group(1)
            if not re.search(rb"/Type\s*/EmbeddedFile\b", dic):
                continue
            lung = re.search(rb"/Length\s+(\d+)(?!\s+\d+\s+R)", dic)
            continut = date[m.end():m.end() + int(lung.group(1))] if lung else date[m.end():date.index(b"endstream", m.end())].rstrip(b"\r\n")
            if b"/FlateDecode" in dic:
                continut = zlib.decompress(continut)
            nr += 1
            dest = os.path.join(folder_xml, f"{os.path.splitext(fisier)[0]}_{nr}.xml")
            with open(dest, "wb") as f:
                f.write(continut)
            print(f"  [OK] {fisier}: atasament extras in {os.path.basename(dest)}")
        if nr == 0:
            print(f"  [!] {fisier}: niciun fisier XML atasat")


def imparte(folder_luna, luni):
    """Muta randurile datate ale unui fisier pe mai multe luni in folderele lunilor lor."""
    baza, luna = os.path.split(folder_luna.rstrip("/\\"))
    with open(os.path.join(folder_luna, "SelectionCriteria.csv"), newline="", encoding="utf-8") as f:
        sc = list(csv.reader(f))
    mutate = 0
    for n in DATATE:
        cale = os.path.join(folder_luna, n + ".csv")
        if not os.path.exists(cale):
            continue
        with open(cale, newline="", encoding="utf-8") as f:
            randuri = list(csv.reader(f))
        i = TABELE[n].index("DATA")
        raman, alte = [], {}
        for r in randuri[1:]:
            l = r[i][:4] + r[i][5:7]
            (alte.setdefault(l, []) if l != luna and r[i][5:7] in luni else raman).append(r)
        with open(cale, "w", newline="", encoding="utf-8") as f:
            csv.writer(f).writerows([TABELE[n]] + raman)
        for l, rr in alte.items():
            dest = os.path.join(os.path.dirname(baza), re.sub(r"\d{4}$", l[:4], os.path.basename(baza)), l)
            if not os.path.isdir(dest):
                os.makedirs(dest)
            if not os.path.exists(os.path.join(dest, "SelectionCriteria.csv")):
                scrie_perioada(dest, sc, l)
            adauga(dest, n, rr, TABELE[n])
            mutate += len(rr)
    scrie_perioada(folder_luna, sc, luna)
    print(f"  [OK] {luna}: {mutate} randuri mutate in lunile {','.join(luni)}")


def scrie_perioada(folder, sc, luna):
    an, l = int(luna[:4]), int(luna[4:])
    rand = [f"{an}-{l:02d}-01", f"{an}-{l:02d}-{calendar.monthrange(an, l)[1]}", str(l), str(an), str(l), str(an)]
    with open(os.path.join(folder, "SelectionCriteria.csv"), "w", newline="", encoding="utf-8") as f:
        csv.writer(f).writerows([sc[0], rand])


if __name__ == "__main__":
    mod = sys.argv[1]
    if mod == "pdf":
        extrage_pdf(sys.argv[2], sys.argv[3])
    elif mod == "xml":
        extrage_xml(sys.argv[2], sys.argv[3], sys.argv[4:])
    else:
        imparte(sys.argv[2], sys.argv[sys.argv.index("--luni") + 1].split(","))
