create table dokument (dokumentid nvarchar(50) primary key, titel nvarchar(100), kunde nvarchar(100), bemerkung nvarchar(100), seiten int, gebucht bit, erstellt_am datetime);
create table dokument_status (dokument_statusnr integer primary key autoincrement, dokumenitid nvarchar(50), reihenfolge int, bezeichnung nvarchar(100));
create table statushistory (statushistorynr integer primary key autoincrement, dokumentid nvarchar(50), status int, erstellt_am datetime);
create table dokumentcoldindexwert (coldindexwertnr integer primary key autoincrement, dokumentid nvarchar(50), wert nvarchar(100));
create table notizen (notiznr integer primary key autoincrement, dokumentid nvarchar(50), notiz nvarchar(1000), erstellt_am datetime);
create table email_attachment (attachmentnr integer primary key autoincrement, dokument_id nvarchar(50), dateiname nvarchar(260));
