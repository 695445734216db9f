-- Righe dell'esempio: impostazioni, moduli e gestioni del programma, punti vendita.

INSERT INTO Configurazioni (CodTipo, Codice, Descrizione, Valore, ValoreNum, ValoreBinary) VALUES
   (0, 3, 'Server SMTP', 'smtp.negozio.local', 0, NULL),
   (0, 4, 'Porta del server SMTP', '', 25, NULL),
   (1, 1, 'Stringa di identificazione', '', 0, ENCRYPTBYPASSPHRASE('<PASSPHRASE>', 'ID-NEGOZIO-0042')),
   (3, 5, 'Parametri del comando di scarico', '/t|/v|/q', 0, NULL),
   (42, 1, 'Punti vendita selezionati', '1|2|', 0, NULL),
   (49, 1, 'Percentuale aggio', '', 1000, NULL),
   (49, 3, 'Data ultima anagrafica importata', '', 20261130, NULL),
   (70, 2, 'EMail del cliente obbligatoria', '', 1, NULL);

INSERT INTO Moduli (IDModulo, Descrizione) VALUES (1, 'Vendite'), (2, 'Ristorazione');

INSERT INTO Gestioni (IDModulo, Codice, Descrizione, Ordinamento) VALUES
   (1, 1, 'Fidelity', 1),
   (2, 2, 'HoReCa', 2),
   (1, 3, 'Ordini cliente', 3);

INSERT INTO PuntiVendita (IDPV, CodPV, Descrizione) VALUES (1, 'PV01', 'Negozio centro'), (2, 'PV02', 'Negozio stazione');
