-- Settings database on the live server: the remote error log and the shooting-order PDFs.
create table if not exists logerrorigglive (Id int auto_increment primary key, CodiceSocieta varchar(20),
  Operazione varchar(50), DataEvento datetime, Descrizione varchar(255), Esito text);
create table if not exists storicopdfodt (CodiceSocieta varchar(20), Anno int, Gara int, Giorno int, Pdf varchar(100),
  primary key (CodiceSocieta, Anno, Gara, Giorno));
