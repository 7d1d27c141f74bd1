CREATE TABLE Gruppi (NomeGruppo TEXT(255), NomeCentroRemoto TEXT(255), RagioneSociale TEXT(255), NomePC TEXT(255), NumHD TEXT(255), Master YESNO);
CREATE TABLE FilePart (FilePathPart TEXT(255), NumeroParte INTEGER, NumeroTotaleParti INTEGER, ProgressivoInvio INTEGER);
