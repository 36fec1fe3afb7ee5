-- Schema and sample data of the product store; the start and test commands make
-- App_Data/ResearchPane.db from it. Names compare without regard to case.
CREATE TABLE Categories (
    CategoryID   INTEGER PRIMARY KEY,
    CategoryName TEXT NOT NULL COLLATE NOCASE
);

CREATE TABLE Products (
    ProductID    INTEGER PRIMARY KEY,
    CategoryID   INTEGER NOT NULL REFERENCES Categories (CategoryID),
    ModelNumber  TEXT NOT NULL COLLATE NOCASE,
    ModelName    TEXT NOT NULL,
    Description  TEXT NOT NULL,
    UnitCost     REAL NOT NULL,
    UnitsInStock INTEGER NOT NULL
);

INSERT INTO Categories VALUES (1, 'Communications');
INSERT INTO Categories VALUES (2, 'Surveillance');
INSERT INTO Categories VALUES (3, 'Disguises');

INSERT INTO Products VALUES (1, 1, 'CM100', 'Pocket Radio', 'A shortwave radio that fits in a jacket pocket and scrambles every call.', 129.99, 12);
INSERT INTO Products VALUES (2, 1, 'CM200', 'Shoe Phone', 'A telephone hidden in the heel of a leather shoe.', 249.50, 4);
INSERT INTO Products VALUES (3, 2, 'SV100', 'Pen Camera', 'A working pen with a camera in its cap that takes forty pictures.', 89.00, 20);
INSERT INTO Products VALUES (4, 2, 'SV200', 'Night Goggles', 'Goggles that see in the dark up to a hundred meters.', 399.00, 0);
INSERT INTO Products VALUES (5, 2, 'SV300', 'Listening Dish', 'A folding dish that hears a whisper across a street.', 179.95, 7);
INSERT INTO Products VALUES (6, 3, 'DG100', 'Rubber Nose', 'A rubber nose with glasses and a moustache for a quick change of face.', 19.99, 50);
INSERT INTO Products VALUES (7, 3, 'DG200', 'Reversible Coat', 'A raincoat that turns from grey to tan in seconds.', 149.00, 9);
