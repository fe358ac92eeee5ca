-- 消費税マスタ: 消費税改定日 (yyyymmdd) から適用される税率 (税No1, %)
CREATE TABLE M_90_消費税 (
    消費税改定日 int NOT NULL PRIMARY KEY,
    税No1 int NOT NULL
);
INSERT INTO M_90_消費税 (消費税改定日, 税No1) VALUES (19890401, 3), (19970401, 5), (20140401, 8), (20191001, 10);
