-- The library tables the statistics rules read (one statement a line).
CREATE TABLE AGS_CHEMICALS (Code TEXT PRIMARY KEY, Description TEXT, [Group] TEXT);
CREATE TABLE AGS_CHEM_GROUP ([Group] TEXT PRIMARY KEY, [Order] TEXT);
CREATE TABLE QUANELIN_CROSSTAB_RPTS (Name TEXT PRIMARY KEY, NumCol INTEGER, NumRow INTEGER, RemoveEmptyFields INTEGER);
CREATE TABLE QUANELIN_FORMATTING (Type TEXT, Formatting_Code_On TEXT, Formatting_Code_Off TEXT);
