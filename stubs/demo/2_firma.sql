-- Stands in for the ERP's demo company: one bank account, the BP/BW definitions, customer 1
-- !NIEOKREŚLONY!, three customers and an employee with accounts, and unsettled documents of both
-- directions dated relative to today. Rows are numbered by their serial columns, in insert order.
SET client_encoding = 'UTF8';

INSERT INTO cdn.BnkRachunki (BRa_Akronim, BRa_RachunekNr) VALUES
  ('BANK', '64 1240 0001 0000 0000 1234 5678');

INSERT INTO cdn.DokDefinicje (DDf_Symbol, DDf_Nazwa) VALUES
  ('BP', 'Bank przyjmie'),
  ('BW', 'Bank wypłaci');

INSERT INTO cdn.Kontrahenci (Knt_Kod, Knt_Nazwa1) VALUES
  ('!NIEOKREŚLONY!', '!NIEOKREŚLONY!'),
  ('ALFA', 'Alfa Sp. z o.o.'),
  ('BETA', 'Beta S.A.'),
  ('GAMMA', 'Gamma Hurtownia');

INSERT INTO cdn.Pracownicy (Pra_Kod) VALUES ('KOWALSKI');

INSERT INTO cdn.PracEtaty (PRE_PraId, PRE_Kod, PRE_Nazwisko, PRE_Imie1, PRE_DataOd, PRE_DataDo) VALUES
  (1, 'KOWALSKI', 'Kowalski', 'Jan', '2020-01-01', '2999-12-31');

INSERT INTO cdn.SchematPlatnosci (SPL_PodmiotTyp, SPL_PodmiotID, SPL_RachunekNr, SPL_RachunekNr0) VALUES
  (1, 2, '88 1020 1026 0000 0000 1111 2222', '88102010260000000011112222'),
  (1, 3, '92 1140 2004 0000 3333 4444 5555', '92114020040000333344445555'),
  (1, 4, '54 1050 1012 0000 0000 6666 7777', '54105010120000000066667777'),
  (3, 1, '30 1090 1014 0000 0000 8888 9999', '30109010140000000088889999');

-- DokumentTyp 1 sales (receipts), 2 purchases and costs (payments).
INSERT INTO cdn.BnkZdarzenia (BZd_DokumentTyp, BZd_DokumentID, BZd_NumerPelny, BZd_NumerObcy,
  BZd_DataDok, BZd_Termin, BZd_Kierunek, BZd_Kwota, BZd_PodmiotTyp, BZd_PodmiotID, BZd_Opis, BZd_ElixirO1) VALUES
  (1, 1, 'FS/1/2026', '', current_date - 20, current_date - 6, 1, 1230.00, 1, 2, 'Sprzedaż towarów', ''),
  (1, 2, 'FS/2/2026', '', current_date - 10, current_date + 4, 1, 500.00, 1, 3, 'Sprzedaż usług', ''),
  (1, 3, 'FS/3/2026', '', current_date - 75, current_date - 61, 1, 199.99, 1, 4, 'Sprzedaż towarów', ''),
  (2, 1, 'FZ/1/2026', 'FV/2026/12/045', current_date - 15, current_date - 1, -1, 861.00, 1, 2, 'Zakup materiałów', ''),
  (2, 2, 'FZ/2/2026', '123/12/2026', current_date - 5, current_date + 9, -1, 2460.00, 1, 4, 'Zakup towarów', ''),
  (2, 3, 'DEL/1/2026', '', current_date - 3, current_date + 4, -1, 350.00, 3, 1, 'Zwrot kosztów delegacji', 'DELEGACJA KRAJOWA 1/2026');
