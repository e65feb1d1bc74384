-- The call list of the ordering program's database DBFoodDeliveryPro.mdb, with the columns that this program writes.
CREATE TABLE tbl_Verwaltung_Anruferliste (
    txt_Telefon TEXT,
    txt_Datum TEXT,
    lng_Datum DOUBLE,
    txt_Zeit TEXT,
    flag_Kunde BOOLEAN
);
