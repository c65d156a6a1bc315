-- Live results database, named by the licence code (codicelicenza).
create table if not exists cartucce (Codice int primary key, Descrizione varchar(100));
create table if not exists fucili (Codice int primary key, Descrizione varchar(100));
create table if not exists programma (Anno int, Gara int, Denominazione1 varchar(200), Nome_Societa varchar(200),
  Specialita varchar(10), Data_Inizio date, Data_Fine date, PiattelliSerie int, Gara_scorrere varchar(1),
  primary key (Anno, Gara));
create table if not exists iscrizioni (Anno int, Gara int, Progressivo int, Reiscrizione varchar(5), Codice int,
  Cognome_Nome varchar(100), Tessera varchar(30), Data_Nascita date, Nazione varchar(30), Categoria varchar(10),
  Qualifica varchar(10), Squadra varchar(100), Cat_Squadra varchar(10), Fucile varchar(10), Cartucce varchar(10),
  Calibro int, BibNumber int, primary key (Anno, Gara, Progressivo, Reiscrizione));
create table if not exists iscrizioniclassspec (Anno int, Gara int, ProgressivoIscr int, Reiscrizione varchar(5),
  NumeroClassSpec int, Valore varchar(50), primary key (Anno, Gara, ProgressivoIscr, Reiscrizione, NumeroClassSpec));
create table if not exists gruppiclassifiche (Anno int, Gara int, Gruppo int, Descrizione varchar(100),
  TipoFinale varchar(10), primary key (Anno, Gara, Gruppo));
create table if not exists gruppiclassificheriga (Anno int, Gara int, Gruppo int, Valore int, Categoria varchar(10),
  Qualifica varchar(10), primary key (Anno, Gara, Gruppo, Valore));
create table if not exists gruppiclassifichesquadra (Anno int, Gara int, Gruppo int, Descrizione varchar(100),
  primary key (Anno, Gara, Gruppo));
create table if not exists risultatitestata (Progressivo int auto_increment primary key, Anno int, Gara int, DataG date,
  Giorno int, Campo int, Batteria int, BatteriaInternet varchar(10), Serie varchar(5), Orario varchar(10),
  Squadra varchar(10), MattinaPomeriggio varchar(10), GruppoFinaleISSF int);
create table if not exists risultatiriga (Progressivo int, ProgressivoIscr int, Reiscrizione varchar(5), Posizione int,
  Pettorale int, Piattelli varchar(100), TotaleBuoni int, RisultatoPrecedente int, TotalePiattelli int,
  Flag1 varchar(5), Flag2 varchar(5), Flag3 varchar(5), FlagS varchar(5), FlagStato int,
  primary key (Progressivo, ProgressivoIscr, Reiscrizione));
create table if not exists premi (Anno int, Gara int, CodiceGruppo int, Progressivo int, Reiscrizione varchar(5));
create table if not exists classifichetestata (Anno int, Gara int, Cod_Gruppo int, Posizione int, Progressivo int,
  Reiscrizione varchar(5), N_Piattelli int, Totale int, Tot_Qualifica int, Tot_Finale int);
create table if not exists classificheriga (Anno int, Gara int, Progressivo int, Reiscrizione varchar(5), Tipo int,
  Numero int, Valore int);
create table if not exists classifichetestatasquadra (Anno int, Gara int, Gruppo int, Posizione int, Nome varchar(100),
  Totale int, Tot_Qualifica int, Tot_Finale int);
create table if not exists classificherigasquadra (Anno int, Gara int, Gruppo int, Posizione int, Numero int,
  Progressivo int, Reiscrizione varchar(5));
create table if not exists classificasquadraserie (Anno int, Gara int, Nome varchar(100), Tipo int, Numero int, Valore int);
