-- STAND-IN: the competition manager's Jet database (GestGare.mdb) as PostgreSQL. Columns come
-- from the program's queries; "select *" readers rely on the positions kept here.
create table programma (Anno text, Gara int, Denominazione1 text, Nome_Societa text, Specialita text,
  Data_Inizio date, Data_Fine date, PiattelliSerie int, Gara_scorrere text);
create table batterie (Anno text, Gara int, Giorno int, Campo int, Batteria int, Serie text, Squadra int, Orario text,
  BatteriaInternet int, MatPom text, GruppoFinaleISSF int, Flag_Stato int default 0, Flag_Nomi int default 0,
  Flag_Risultati int default 0,
  Progressivo1 int, Reiscrizione1 text, Serie1 text, BuoniPrec1 int, Progressivo2 int, Reiscrizione2 text, Serie2 text, BuoniPrec2 int,
  Progressivo3 int, Reiscrizione3 text, Serie3 text, BuoniPrec3 int, Progressivo4 int, Reiscrizione4 text, Serie4 text, BuoniPrec4 int,
  Progressivo5 int, Reiscrizione5 text, Serie5 text, BuoniPrec5 int, Progressivo6 int, Reiscrizione6 text, Serie6 text, BuoniPrec6 int);
create table iscrizioni (Anno text, Gara int, Progressivo int, Reiscrizione text, Codice int, Cognome_Nome text,
  Tessera text, Data_Nascita text, Nazione text, Categoria text, Qualifica text, Squadra text, Cat_Squadra text,
  Fucile text, Cartucce text, Calibro int, BibNumber int, Class_Spec1 text, Class_Spec2 text, Class_Spec3 text,
  Class_Spec4 text, Class_Spec5 text, Class_Spec6 text, Class_Spec7 text, Class_Spec8 text, Class_Spec9 text,
  N_Posizione1 int, N_Posizione2 int, N_Posizione3 int, N_PosizioneF int,
  Pettorale1 int, Pettorale2 int, Pettorale3 int, PettoraleF int);
create table risultati (Anno text, Gara int, Progressivo int, Reiscrizione text,
  Serie1_1 text, Serie1_2 text, Buoni1 int, Zeri1 int, Serie2_1 text, Serie2_2 text, Buoni2 int, Zeri2 int,
  Serie3_1 text, Serie3_2 text, Buoni3 int, Zeri3 int, Serie4_1 text, Serie4_2 text, Buoni4 int, Zeri4 int,
  Serie5_1 text, Serie5_2 text, Buoni5 int, Zeri5 int, Serie6_1 text, Serie6_2 text, Buoni6 int, Zeri6 int,
  Serie7_1 text, Serie7_2 text, Buoni7 int, Zeri7 int, Serie8_1 text, Serie8_2 text, Buoni8 int, Zeri8 int,
  SerieF_1 text, SerieF_2 text, BuoniF int, ZeriF int, SerieI_1 text, SerieI_2 text, BuoniI int, ZeriI int,
  SerieJ_1 text, SerieJ_2 text, BuoniJ int, ZeriJ int, SerieK_1 text, SerieK_2 text, BuoniK int, ZeriK int,
  SerieL_1 text, SerieL_2 text, BuoniL int, ZeriL int, SerieM_1 text, SerieM_2 text, BuoniM int, ZeriM int,
  SerieS_1 text, SerieS_2 text, BuoniS int, ZeriS int, SerieV_1 text, SerieV_2 text, BuoniV int, ZeriV int,
  PosizioneI int, PosizioneJ int, PosizioneK int, PosizioneL int, PosizioneM int, PosizioneS int, PosizioneV int,
  Barrage int, Americano1 int);
create table classifiche (Anno text, Gara int, Cod_Gruppo int, Posizione int, Progressivo int, Reiscrizione text,
  Nome text, Descrizione text, Premiato int, N_Piattelli int, Totale int, Tot_Qualifica int, Tot_Finale int,
  Serie1 int, Serie2 int, Serie3 int, Serie4 int, Serie5 int, Serie6 int, Serie7 int, Serie8 int, SerieF int,
  Barrage1 int default 0, Barrage2 int default 0, Barrage3 int default 0, Americano1 int default 0, Americano2 int default 0,
  Americano3 int default 0,
  Progressivo1 int, Reiscrizione1 text, Progressivo2 int, Reiscrizione2 text, Progressivo3 int, Reiscrizione3 text,
  Progressivo4 int, Reiscrizione4 text, Progressivo5 int, Reiscrizione5 text, Progressivo6 int, Reiscrizione6 text);
create table gruppiclassifiche (Anno text, Gara int, Gruppo int, Descrizione text, TipoFinale text);
do $$ begin
  for n in 1..50 loop
    execute format('alter table gruppiclassifiche add column Cat%s text, add column Qua%s text', n, n);
  end loop;
end $$;
create table tabcartucce (Codice int, Descrizione text);
create table tabfucili (Codice int, Descrizione text);
create table tabspecialita (Codice text, Descrizione text);

-- Jet's IsNull and IsNumeric.
create function isnull(anyelement) returns boolean as 'select $1 is null' language sql immutable;
create function isnumeric(text) returns boolean as $$select $1 ~ '^\s*[-+]?[0-9]+([.,][0-9]+)?\s*$'$$ language sql immutable;
