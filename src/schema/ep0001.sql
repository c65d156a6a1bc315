-- Local EP0001 scoring database (GloEPMode <> 0): squad line-ups and target strings.
create table if not exists NOMI (Gara int, Giorno int, N_Campo int, Batteria int, Disc varchar(5) not null default '',
  Serie varchar(5), Pettorale1 int, Pettorale2 int, Pettorale3 int, Pettorale4 int, Pettorale5 int, Pettorale6 int);
create table if not exists RISULTATI (Gara int, N_Campo int, Batteria int, Pettorale int, Serie varchar(5),
  Specialita varchar(5), Piattelli varchar(60));
