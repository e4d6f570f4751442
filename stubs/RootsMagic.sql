-- The tables of a RootsMagic database, with just the columns that RMSanity's checks read, and a
-- small tree with no fault in it.
CREATE TABLE MultimediaTable (MediaID INTEGER PRIMARY KEY, MediaPath TEXT COLLATE RMNOCASE, MediaFile TEXT COLLATE RMNOCASE);
CREATE TABLE MediaLinkTable (MediaID INTEGER);
CREATE TABLE EventTable (EventID INTEGER PRIMARY KEY, EventType INTEGER, OwnerID INTEGER, PlaceID INTEGER, SiteID INTEGER, IsPrivate INTEGER);
CREATE TABLE FactTypeTable (FactTypeID INTEGER PRIMARY KEY, Name TEXT COLLATE RMNOCASE);
CREATE TABLE PlaceTable (PlaceID INTEGER PRIMARY KEY, PlaceType INTEGER, Name TEXT COLLATE RMNOCASE, MasterID INTEGER);
INSERT INTO FactTypeTable VALUES (1, 'Birth'), (2, 'Soc Sec No');
INSERT INTO PlaceTable VALUES (1, 0, 'Springfield, Illinois', 0), (2, 2, 'St. John''s Church', 1);
INSERT INTO EventTable VALUES (1, 1, 1, 1, 2, 0), (2, 2, 1, 0, 0, 1);
