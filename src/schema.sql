CREATE TABLE IF NOT EXISTS Tログイン情報 (
    ログインNo INTEGER PRIMARY KEY,
    サイト名 TEXT,
    アカウント名 TEXT,
    ログインID TEXT,
    パスワード TEXT
);
CREATE TABLE IF NOT EXISTS Tヤフオク (
    ヤフNo INTEGER PRIMARY KEY,
    チェック BOOLEAN,
    URL TEXT,
    出品状況 TEXT,
    価格 INTEGER,
    価格控 INTEGER,
    アクセス INTEGER,
    ウォッチ INTEGER,
    全国料金 INTEGER,
    出品日INT INTEGER,
    返品可 BOOLEAN,
    値下可 BOOLEAN,
    詳細未取得 BOOLEAN
);
