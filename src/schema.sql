-- The dial-plan tables, with the columns that the library's SQL names.
CREATE TABLE IF NOT EXISTS DialRules_Local (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    CountryID VARCHAR(10) NOT NULL,
    AreaCode VARCHAR(255) NOT NULL,   -- a regex matched against "+" & country code & area code
    LocalNumber VARCHAR(255) NOT NULL
);

CREATE TABLE IF NOT EXISTS NANPA_NPA (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    NPA CHAR(3) NOT NULL,
    CountryID VARCHAR(10) NOT NULL
);

CREATE TABLE IF NOT EXISTS Rulesets (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    CallParkStart VARCHAR(20) NULL,
    CallParkEnd VARCHAR(20) NULL
);

CREATE TABLE IF NOT EXISTS Extensions (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    RulesetID INT NOT NULL,
    Name VARCHAR(255) NOT NULL,
    BaseNum VARCHAR(20) NOT NULL,
    ExtStart VARCHAR(20) NOT NULL,
    ExtEnd VARCHAR(20) NULL,
    DID BOOLEAN NOT NULL,
    SingleNum BOOLEAN NOT NULL,
    LyncOnly BOOLEAN NOT NULL,
    ExtDigits INT NULL
);
