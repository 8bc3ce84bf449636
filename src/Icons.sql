-- The icon database that the menu reads (Settings.IconPath): each icon's file bytes, its pack and
-- whether it shows in the shell menu.
CREATE TABLE tblIcons (
    ID INTEGER PRIMARY KEY,
    clmName TEXT NOT NULL,
    clmInShell INTEGER NOT NULL DEFAULT 0,
    clmIcon BLOB NOT NULL
);

CREATE VIEW vShellIcons AS
    SELECT ID, clmName, clmInShell, clmIcon FROM tblIcons;
