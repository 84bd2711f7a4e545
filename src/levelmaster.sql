-- The levelmaster database: one row per tank of the gauging system.
CREATE TABLE tanks (
  tankId INTEGER PRIMARY KEY,
  liquidType INTEGER NOT NULL DEFAULT 0,
  doubleMeasuring INTEGER NOT NULL DEFAULT 0,
  distanceBetweenPipes REAL NOT NULL DEFAULT 0
);
INSERT INTO tanks VALUES (1, 1, 1, 0), (2, 2, 1, 1.5), (3, 1, 1, 0);
