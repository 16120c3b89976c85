-- The FC database: this installation's cloud settings and the tables that TmgUploader exports.
-- Times are stored as text, 'yyyy-MM-dd HH:mm:ss'.
CREATE TABLE M_クラウド設定 (
	クラウドID TEXT NOT NULL,
	前回アップロード日時 TEXT,
	前回アップロード日時_利用者職員 TEXT
);
CREATE TABLE M_登録情報_保険外サービス (ID INTEGER PRIMARY KEY, サービス名 TEXT, 単価 INTEGER, 更新日時 TEXT NOT NULL);
CREATE TABLE M_登録情報_居住サービス (ID INTEGER PRIMARY KEY, サービス名 TEXT, 単価 INTEGER, 更新日時 TEXT NOT NULL);
CREATE TABLE M_利用者_個人 (ID INTEGER PRIMARY KEY, 氏名 TEXT, 退所 BOOLEAN, 更新日時 TEXT NOT NULL);
CREATE TABLE M_登録情報_職員 (ID INTEGER PRIMARY KEY, 氏名 TEXT, 在職 BOOLEAN, 更新日時 TEXT NOT NULL);
CREATE TABLE T_バイナリ (ID INTEGER PRIMARY KEY, ファイル名 TEXT, データ BLOB, 更新日時 TEXT NOT NULL);
