-- MT0904A 売掛元帳：テーブルとメッセージ（KAISYA は会社）
CREATE TABLE SYSTM (KAISYA integer PRIMARY KEY, HAJIME integer NOT NULL, SIME integer NOT NULL);
CREATE TABLE TENPO (KAISYA integer, TENPO integer, NAME varchar(40) NOT NULL, PRIMARY KEY (KAISYA, TENPO));
CREATE TABLE BUMON (KAISYA integer, BUMON integer, NAME varchar(40) NOT NULL, PRIMARY KEY (KAISYA, BUMON));
CREATE TABLE SYOHN (KAISYA integer, TENPO integer, JAN bigint, NAME varchar(40) NOT NULL, PRIMARY KEY (KAISYA, TENPO, JAN));
CREATE TABLE SNAME (KAISYA integer, MAIN integer, SUB bigint, NAME varchar(40) NOT NULL, VALUE1 numeric NOT NULL DEFAULT 0,
                    PRIMARY KEY (KAISYA, MAIN, SUB));
CREATE TABLE KMF (KAISYA integer, TOKUI bigint, NAME varchar(40) NOT NULL, KANA varchar(40) NOT NULL, CLASS integer NOT NULL DEFAULT 0,
                  SIME1 integer NOT NULL DEFAULT 0, SIME2 integer NOT NULL DEFAULT 0, SIME3 integer NOT NULL DEFAULT 0,
                  SIME4 integer NOT NULL DEFAULT 0, PRIMARY KEY (KAISYA, TOKUI));
CREATE TABLE MSG (KAISYA integer, NO integer, MSG1 varchar(100) NOT NULL, PRIMARY KEY (KAISYA, NO));
-- 売上伝票　KUBN 1:売上 2:返品 30:入金（DKUBN は 1,2 は KUBN、30 は入金種別 31～39）
CREATE TABLE URTZT (KAISYA integer, TENPO integer, SDATE integer, REGNO integer, DENP integer, KYAKU bigint NOT NULL,
                    KUBN integer NOT NULL, DKUBN integer NOT NULL, URI bigint NOT NULL DEFAULT 0, HENPIN bigint NOT NULL DEFAULT 0,
                    NYUKIN bigint NOT NULL DEFAULT 0, TAX bigint NOT NULL DEFAULT 0, BIKOU varchar(60) NOT NULL DEFAULT '',
                    BIKOU1 varchar(60) NOT NULL DEFAULT '', PRIMARY KEY (KAISYA, TENPO, SDATE, REGNO, DENP));
CREATE INDEX URTZT_IDX_1 ON URTZT (KAISYA, KYAKU, SDATE);
-- 売上明細　JAN 0 は部門行
CREATE TABLE URTZM (KAISYA integer, TENPO integer, SDATE integer, REGNO integer, DENP integer, GYO integer,
                    JAN bigint NOT NULL DEFAULT 0, BUMON integer NOT NULL DEFAULT 0, TAXKUBN integer NOT NULL DEFAULT 0,
                    KOSU bigint NOT NULL DEFAULT 0, URI bigint NOT NULL DEFAULT 0, HENPIN bigint NOT NULL DEFAULT 0,
                    URI_ZEINUKI bigint NOT NULL DEFAULT 0, HENPIN_ZEINUKI bigint NOT NULL DEFAULT 0,
                    PRIMARY KEY (KAISYA, TENPO, SDATE, REGNO, DENP, GYO));
-- 売掛範囲（作業）：自店舗・端末ごとの得意先、店舗範囲、日付範囲
CREATE TABLE KAURKAN (KAISYA integer, TENPO integer, TANMATSU integer, KYAKU bigint, TENPO_S integer NOT NULL,
                      TENPO_E integer NOT NULL, DATE_S integer NOT NULL, DATE_E integer NOT NULL,
                      PRIMARY KEY (KAISYA, TENPO, TANMATSU, KYAKU));

INSERT INTO MSG (KAISYA, NO, MSG1) VALUES
 (1, 15, '該当するデーターがありません。'),
 (1, 17, '店舗を正しく入力してください。'),
 (1, 20, '処理を中止しました。'),
 (1, 21, 'ファイルは既にオープンされています。'),
 (1, 22, 'ＣＳＶファイルの拡張子は .csv にしてください。'),
 (1, 23, 'ＰＤＦファイルの拡張子は .pdf にしてください。'),
 (1, 26, 'ＣＳＶファイル書出し中です。しばらくお待ちください。'),
 (1, 27, '処理を終了しました。'),
 (1, 28, 'ＰＤＦファイル書出しします。しばらくお待ちください。'),
 (1, 29, 'ＰＤＦファイル書出し中です。しばらくお待ちください。'),
 (1, 37, '集計中です。。。。'),
 (1, 90, '画面定義ファイルが読めません。ファイルを確認してください。');
