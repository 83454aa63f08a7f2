-- The Northwind data that each peer answers from, and the work tables that gather a search.
-- The build writes it into Northwind.mdb beside P2P.exe (sqlite3, where Jet is not to be had).
CREATE TABLE 得意先 (得意先コード INTEGER PRIMARY KEY, 得意先名 TEXT NOT NULL);
CREATE TABLE 商品 (商品コード INTEGER PRIMARY KEY, 商品名 TEXT NOT NULL);
CREATE TABLE 受注 (受注コード INTEGER PRIMARY KEY, 得意先コード INTEGER NOT NULL REFERENCES 得意先, 受注日 TEXT NOT NULL);
CREATE TABLE 受注明細 (受注コード INTEGER NOT NULL REFERENCES 受注, 商品コード INTEGER NOT NULL REFERENCES 商品,
    単価 INTEGER NOT NULL, 数量 INTEGER NOT NULL, 割引 INTEGER NOT NULL, PRIMARY KEY (受注コード, 商品コード));
CREATE TABLE wTokuisaki (得意先コード INTEGER, 得意先名 TEXT);
CREATE TABLE wOrder (受注コード INTEGER, 得意先コード INTEGER, 受注日 TEXT, 商品名 TEXT, 単価 INTEGER, 数量 INTEGER, 割引 INTEGER);

INSERT INTO 得意先 VALUES (1, 'レストラン青山'), (2, '喫茶ポプラ'), (3, 'スーパー北野'), (4, 'フランス料理ソレイユ'),
    (5, '酒の大黒屋'), (6, 'レストラン港南'), (7, '喫茶ひだまり'), (8, '日本料理みやび');
INSERT INTO 商品 VALUES (1, 'チャイ'), (2, 'コーヒー豆'), (3, 'ビール'), (4, '日本酒'), (5, 'チーズ'), (6, 'パスタ'),
    (7, 'オリーブオイル'), (8, '紅茶');
INSERT INTO 受注 VALUES (10248, 1, '1996-07-04'), (10249, 1, '1996-07-05'), (10250, 2, '1996-07-08'),
    (10251, 3, '1996-07-08'), (10252, 4, '1996-07-09'), (10253, 5, '1996-07-10'), (10254, 6, '1996-07-11'),
    (10255, 8, '1996-07-12');
INSERT INTO 受注明細 VALUES (10248, 6, 1400, 12, 0), (10248, 5, 980, 10, 0), (10249, 3, 350, 24, 5),
    (10250, 1, 1800, 10, 0), (10250, 2, 2300, 5, 10), (10251, 8, 1200, 6, 0), (10252, 7, 2100, 4, 0),
    (10252, 5, 980, 8, 5), (10253, 4, 3200, 12, 10), (10253, 3, 350, 48, 15), (10254, 6, 1400, 20, 5),
    (10255, 4, 3200, 6, 0);
