-- Schema of the Mirenia monitor's database (SQL Server; also run by stubs/SqlServer on SQLite).

CREATE TABLE ホスト連携情報 (
    c_id   NVARCHAR(2)   NOT NULL,
    c_key  NVARCHAR(20)  NOT NULL,
    c_skey NVARCHAR(10)  NOT NULL,
    c_data NVARCHAR(255) NULL,
    c_wk   NVARCHAR(255) NULL,
    c_swk  NVARCHAR(255) NULL,
    c_ad   NVARCHAR(255) NULL,
    c_seki NVARCHAR(255) NULL,
    c_scd  NVARCHAR(255) NULL,
    c_ad1  NVARCHAR(255) NULL,
    c_ad2  NVARCHAR(255) NULL,
    CONSTRAINT PK_ホスト連携情報 PRIMARY KEY (c_id, c_key, c_skey)
);
GO

-- Eras: c_key era number, c_skey first day (yyyyMMdd), c_data name, c_wk letter.
CREATE TABLE 和暦マスタ (
    c_key  INT          NOT NULL,
    c_skey INT          NOT NULL,
    c_data NVARCHAR(10) NOT NULL,
    c_wk   NVARCHAR(1)  NOT NULL,
    CONSTRAINT PK_和暦マスタ PRIMARY KEY (c_key)
);
GO

INSERT INTO 和暦マスタ (c_key, c_skey, c_data, c_wk) VALUES (1, 18680125, N'明治', N'M');
INSERT INTO 和暦マスタ (c_key, c_skey, c_data, c_wk) VALUES (2, 19120730, N'大正', N'T');
INSERT INTO 和暦マスタ (c_key, c_skey, c_data, c_wk) VALUES (3, 19261225, N'昭和', N'S');
INSERT INTO 和暦マスタ (c_key, c_skey, c_data, c_wk) VALUES (4, 19890108, N'平成', N'H');
INSERT INTO 和暦マスタ (c_key, c_skey, c_data, c_wk) VALUES (5, 20190501, N'令和', N'R');
GO
