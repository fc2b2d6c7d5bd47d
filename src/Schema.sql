-- The database that rentetra works on: every catalog (Mali<year>, a branch, Sanavat, the online
-- database) starts from this script. Batches are separated by GO.

CREATE TABLE smsBankExcept (
    id INT IDENTITY(1,1) PRIMARY KEY,
    fldShomareHesab nvarchar(50)
)
GO

-- Sales invoices and their lines.
CREATE TABLE tblForoosh (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldShomareFactorForoosh bigint NOT NULL,
    fldShomareSanad bigint NOT NULL,
    fldDate int,
    fldSharhFactor nvarchar(200),
    fldCodeTafsili nvarchar(20),
    fldMablaghKolFactor decimal(18,0),
    fldArzeshAfzode decimal(18,0),
    fldCodeVasete nvarchar(20),
    fldCodeVasete2 nvarchar(20),
    fldShomareFactorServer bigint,
    fldShomareFactorClient bigint
)
GO

CREATE TABLE tblRizeForoosh (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldShomareSanad bigint,
    fldShomareFactor bigint,
    fldCodeVasete nvarchar(20),
    fldCodeVasete2 nvarchar(20),
    fldCodeTafsili nvarchar(20),
    fldCodeUser nvarchar(20),
    fldRadif int,
    fldCodeAnbar nvarchar(20),
    fldCodeKala nvarchar(20),
    fldSharhKala nvarchar(200),
    fldTedadCarton decimal(18,2),
    fldTedadJoz decimal(18,2),
    fldFeeJoz decimal(18,0),
    fldFeeYekCarton decimal(18,0),
    fldFeeKol decimal(18,0),
    fldDarsadTakhfif decimal(18,2),
    fldMablaghTakhfif decimal(18,0),
    fldFeeVahed1BadAzTakhfif decimal(18,0),
    fldFeeVahed2BadAzTakhfif decimal(18,0),
    fldArzeshAfzode decimal(18,0),
    fldFeeKolBadAzTakhfif decimal(18,0),
    fldMablaghKhales decimal(18,0),
    fldType nvarchar(20),
    fldDate int,
    fldTime nvarchar(10),
    fldShomareEnteghal bigint,
    fldShomareBargasht bigint,
    fldDateEngheza int,
    fldShomareAmani bigint,
    fldDateUpdate int,
    fldEshantion nvarchar(20),
    fldGhymatMasrafkonande decimal(18,0),
    fldCodeMasterEshantion nvarchar(20)
)
GO

-- Receipts: cash, up to three banks, cheques and discount, each with its account and description.
CREATE TABLE tblDaryaft (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldShomareDaryaft bigint NOT NULL,
    fldShomareSanad bigint NOT NULL,
    fldDate int,
    fldCodeTafzili nvarchar(10),
    fldSharh nvarchar(200),
    fldNaghd decimal(18,0),
    fldCodeMoinSandoogh nvarchar(10),
    fldSharhNaghd nvarchar(200),
    fldBank decimal(18,0),
    fldCodeMoinBank nvarchar(10),
    fldSharhBank nvarchar(200),
    fldBank2 decimal(18,0),
    fldCodeMoinBank2 nvarchar(10),
    fldSharhBank2 nvarchar(200),
    fldBank3 decimal(18,0),
    fldCodeMoinBank3 nvarchar(10),
    fldSharhBank3 nvarchar(200),
    fldMablaghCheck decimal(18,0),
    fldSharhCheck nvarchar(200),
    fldTakhfif decimal(18,0),
    fldSharhTakhfif nvarchar(200),
    fldCodeVasete nvarchar(20),
    fldNoeKhata nvarchar(30)
)
GO

-- Due dates and amounts are text: the program strips "/" and "," from them.
CREATE TABLE tblCheckeDaryafti (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldShomareDaryaft bigint,
    fldShomareCheck nvarchar(50),
    fldsayad nvarchar(50),
    fldShaba nvarchar(50),
    fldShomareHesab nvarchar(50),
    fldDateSarResid nvarchar(10),
    fldCodeBank nvarchar(10),
    fldShobe nvarchar(50),
    fldSharheDaryaft nvarchar(200),
    fldMablagh nvarchar(30),
    fldCodeSahebeCheck nvarchar(20)
)
GO

-- Vouchers, the chart of accounts, detail accounts and cost centres: what the year-end archive copies.
CREATE TABLE tblSodooreSanad (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldSanad bigint,
    fldDay int,
    fldMonth int,
    fldYear int,
    fldCodeKol nvarchar(10),
    fldCodeMoin nvarchar(10),
    fldCodeTafzili nvarchar(10),
    fldCodeMarkaz1 nvarchar(10),
    fldCodeMarkaz2 nvarchar(10),
    fldBedehkar decimal(18,0),
    fldBestankar decimal(18,0),
    fldRadif int,
    fldCodeSharh nvarchar(10),
    fldDate int,
    fldSharh nvarchar(200),
    fldMoinKamel nvarchar(20),
    fldCodeNoeTafzili nvarchar(10),
    fldGhateiMovaghat nvarchar(10),
    fldGhateiDaem nvarchar(10),
    fldSanadGhadim nvarchar(20)
)
GO

CREATE TABLE tblKolMoin (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldCodeHesab nvarchar(10),
    fldSharheHesab nvarchar(100),
    fldNoeHesab nvarchar(20),
    fldCodeNoeHesab nvarchar(10),
    fldMarkazFirst nvarchar(10),
    fldMarkazSecond nvarchar(10)
)
GO

CREATE TABLE tblMarkaz1 (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldCode nvarchar(10),
    fldSharh nvarchar(100)
)
GO

CREATE TABLE tblMarkaz2 (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldCode nvarchar(10),
    fldSharh nvarchar(100)
)
GO

CREATE TABLE tblTafzili (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldNoeHesab nvarchar(20),
    fldSharheTafzili nvarchar(100),
    fldCodeTafzili nvarchar(10),
    fldCodeNoe nvarchar(10)
)
GO

-- One-row settings tables: the base accounts, and the year's opening and closing voucher numbers.
CREATE TABLE tblPaye (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldKol nvarchar(10),
    fldMoin nvarchar(10),
    fldTafzili nvarchar(10),
    fldMarkaz1 nvarchar(10),
    fldMarkaz2 nvarchar(10)
)
GO

INSERT INTO tblPaye (fldKol, fldMoin, fldTafzili, fldMarkaz1, fldMarkaz2) VALUES ('', '', '', '', '')
GO

CREATE TABLE tblControlPanel (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldShomareEftetahie bigint,
    fldShomareEkhtetamie bigint
)
GO

INSERT INTO tblControlPanel (fldShomareEftetahie, fldShomareEkhtetamie) VALUES (1, 0)
GO

-- The subsidiary-ledger account that each named purpose (salary, commission ...) posts to.
CREATE TABLE tblCodeMoinHesab (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldName nvarchar(50),
    fldCodeMoin nvarchar(20)
)
GO

-- A visitor's commission code and supervisor.
CREATE TABLE tblVizitor (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    fldCodeVizitor nvarchar(20),
    fldCodePoorsant int,
    fldCodeSuperVizor nvarchar(20),
    fldCodePoorsantSuperVizor int
)
GO

CREATE PROCEDURE CodeMoinHesab @Name nvarchar(50), @Code nvarchar(50) OUTPUT
AS
BEGIN
    SELECT @Code = fldCodeMoin FROM tblCodeMoinHesab WHERE fldName = @Name;
END
GO

CREATE PROCEDURE InfoPoorsantVizitor @Code nvarchar(50), @CodePoorsant int OUTPUT, @CodeSuperVizor nvarchar(50) OUTPUT, @CodePoorsantSuperVizor int OUTPUT
AS
BEGIN
    SELECT @CodePoorsant = fldCodePoorsant, @CodeSuperVizor = fldCodeSuperVizor, @CodePoorsantSuperVizor = fldCodePoorsantSuperVizor
        FROM tblVizitor WHERE fldCodeVizitor = @Code;
END
GO

CREATE PROCEDURE ShowCheckDaryafti @fldShomareSanad nvarchar(50)
AS
BEGIN
    SELECT c.ID, c.fldShomareCheck, c.fldsayad, c.fldShaba, c.fldShomareHesab, c.fldDateSarResid, c.fldCodeBank,
            c.fldShobe, c.fldSharheDaryaft, c.fldMablagh
        FROM tblCheckeDaryafti c INNER JOIN tblDaryaft d ON c.fldShomareDaryaft = d.fldShomareDaryaft
        WHERE d.fldShomareSanad = @fldShomareSanad ORDER BY c.ID;
END
GO

CREATE PROCEDURE ShowDaryaftInfoChandBank @ShomareDaryaft bigint, @TypeDaryaft nvarchar(20),
    @ShomareSanad nvarchar(50) OUTPUT, @DateDaryaft int OUTPUT, @CodeTafzili nvarchar(10) OUTPUT, @SharheKol nvarchar(200) OUTPUT,
    @Naghd decimal(18,0) OUTPUT, @CodeMoinSandoogh nvarchar(10) OUTPUT, @SNaghd nvarchar(200) OUTPUT,
    @Bank decimal(18,0) OUTPUT, @CodeMoinBank nvarchar(10) OUTPUT, @SBank nvarchar(200) OUTPUT,
    @Bank2 decimal(18,0) OUTPUT, @CodeMoinBank2 nvarchar(10) OUTPUT, @SBank2 nvarchar(200) OUTPUT,
    @Bank3 decimal(18,0) OUTPUT, @CodeMoinBank3 nvarchar(10) OUTPUT, @SBank3 nvarchar(200) OUTPUT,
    @MablaghCheck decimal(18,0) OUTPUT, @SCheck nvarchar(200) OUTPUT, @Takhfif decimal(18,0) OUTPUT, @STakhfif nvarchar(200) OUTPUT,
    @CodeVasete nvarchar(20) OUTPUT, @NoeKhata nvarchar(30) OUTPUT
AS
BEGIN
    SELECT @ShomareSanad = fldShomareSanad, @DateDaryaft = ISNULL(fldDate, 0), @CodeTafzili = fldCodeTafzili, @SharheKol = fldSharh,
            @Naghd = ISNULL(fldNaghd, 0), @CodeMoinSandoogh = fldCodeMoinSandoogh, @SNaghd = fldSharhNaghd,
            @Bank = ISNULL(fldBank, 0), @CodeMoinBank = fldCodeMoinBank, @SBank = fldSharhBank,
            @Bank2 = ISNULL(fldBank2, 0), @CodeMoinBank2 = fldCodeMoinBank2, @SBank2 = fldSharhBank2,
            @Bank3 = ISNULL(fldBank3, 0), @CodeMoinBank3 = fldCodeMoinBank3, @SBank3 = fldSharhBank3,
            @MablaghCheck = ISNULL(fldMablaghCheck, 0), @SCheck = fldSharhCheck, @Takhfif = ISNULL(fldTakhfif, 0), @STakhfif = fldSharhTakhfif,
            @CodeVasete = fldCodeVasete, @NoeKhata = fldNoeKhata
        FROM tblDaryaft WHERE fldShomareDaryaft = @ShomareDaryaft;
END
GO

-- The rows of an invoice and of a receipt's cheques, as the transfer sends them (matched by position).
CREATE TYPE RizeForooshType AS TABLE (
    fldShomareSanad nvarchar(20), fldShomareFactor nvarchar(20), fldCodeVasete nvarchar(20), fldCodeVasete2 nvarchar(20),
    fldCodeTafsili nvarchar(20), fldCodeUser nvarchar(20), fldRadif nvarchar(20), fldCodeAnbar nvarchar(20), fldCodeKala nvarchar(20),
    fldSharhKala nvarchar(200), fldTedadCarton nvarchar(20), fldTedadJoz nvarchar(20), fldFeeJoz nvarchar(20), fldFeeYekCarton nvarchar(20),
    fldFeeKol nvarchar(20), fldDarsadTakhfif nvarchar(20), fldMablaghTakhfif nvarchar(20), fldFeeVahed1BadAzTakhfif nvarchar(20),
    fldFeeVahed2BadAzTakhfif nvarchar(20), fldArzeshAfzode nvarchar(20), fldFeeKolBadAzTakhfif nvarchar(20), fldMablaghKhales nvarchar(20),
    fldType nvarchar(20), fldDate nvarchar(20), fldTime nvarchar(20), fldDateEngheza nvarchar(20), fldEshantion nvarchar(20),
    fldGheimatMasrafkonande nvarchar(20), fldCodeMasterEshantion nvarchar(20)
)
GO

CREATE TYPE CheckDaryaftiType AS TABLE (
    ID nvarchar(20), fldShomareCheck nvarchar(50), fldSayand nvarchar(50), fldShaba nvarchar(50), fldShomareHesab nvarchar(50),
    fldDateSarResid nvarchar(20), fldCodeBank nvarchar(10), fldShobe nvarchar(50), fldSharheDaryaft nvarchar(200),
    fldMablagh nvarchar(30), fldCodeSahebeCheck nvarchar(20)
)
GO

-- Writes an invoice with the next number: its header, its lines and, when the receipt has amounts,
-- a receipt under the same document number with its cheques. @strResult is the invoice's number,
-- @strResult2 the receipt's number or 0. The receipt's account codes have no default: every call sends them.
CREATE PROCEDURE InsertInfoForoosh
    @typeNetwork nvarchar(10) = NULL, @flagForoosh nvarchar(10) = NULL, @MultiFee bigint = NULL,
    @dtCheckDaryafti CheckDaryaftiType READONLY, @intHasRowCheckDaryafti int = 0, @lngMablaghKolCheckHa decimal(18,0) = 0,
    @lngMablaghNaghdDaryaft decimal(18,0) = 0, @lngMablaghBankDaryaft decimal(18,0) = 0, @lngMablaghBankDaryaft2 decimal(18,0) = 0,
    @lngMablaghBankDaryaft3 decimal(18,0) = 0, @lngMablaghTakhfifDaryaft decimal(18,0) = 0,
    @dtForoosh RizeForooshType READONLY,
    @fldSharhfactor nvarchar(200) = '', @fldShomarefactor bigint = 0, @fldShomaresanad bigint = 0, @fldDate int = 0,
    @fldCodeTafsili nvarchar(20) = NULL, @fldCodeSuperVizor nvarchar(20) = NULL, @lngMablaghPorsantSuperVizor float = 0,
    @fldCodeVasete nvarchar(20) = NULL, @fldCodeVasete2 nvarchar(20) = NULL, @lngMablaghPorsant decimal(18,0) = 0,
    @lngHazineHamlVaNaghl decimal(18,0) = 0, @lngArzeshAfzode decimal(18,0) = 0, @lngMablaghKolFactor decimal(18,0) = 0,
    @lngCodeSandoghDaryaft nvarchar(10), @lngCodeBankDaryaft nvarchar(10), @lngCodeBankDaryaft2 nvarchar(10),
    @lngCodeBankDaryaft3 nvarchar(10), @ShomarePeigiri nvarchar(50) = '', @ShomarePeigiri2 nvarchar(50) = '',
    @ShomarePeigiri3 nvarchar(50) = '', @strSharhNaghd nvarchar(200) = '', @strSharhBank nvarchar(200) = '',
    @strSharhBank2 nvarchar(200) = '', @strSharhBank3 nvarchar(200) = '', @strSharhCheck nvarchar(200) = '',
    @strSharhTakhfif nvarchar(200) = '', @strSharhKoli nvarchar(200) = '', @ShomarePishfactor bigint = 0,
    @strResult nvarchar(25) OUTPUT, @strResult2 nvarchar(25) OUTPUT, @flagInsert nvarchar(10) = NULL
AS
BEGIN
    DECLARE @ShomareFactor bigint;
    DECLARE @ShomareSanad bigint;
    DECLARE @ShomareDaryaft bigint;
    SELECT @ShomareFactor = ISNULL(MAX(fldShomareFactorForoosh), 0) + 1, @ShomareSanad = ISNULL(MAX(fldShomareSanad), 0) + 1 FROM tblForoosh;
    INSERT INTO tblForoosh (fldShomareFactorForoosh, fldShomareSanad, fldDate, fldSharhFactor, fldCodeTafsili, fldMablaghKolFactor, fldArzeshAfzode)
        VALUES (@ShomareFactor, @ShomareSanad, @fldDate, @fldSharhfactor, @fldCodeTafsili, @lngMablaghKolFactor, @lngArzeshAfzode);
    INSERT INTO tblRizeForoosh (fldShomareSanad, fldShomareFactor, fldCodeVasete, fldCodeVasete2, fldCodeTafsili, fldCodeUser, fldRadif,
            fldCodeAnbar, fldCodeKala, fldSharhKala, fldTedadCarton, fldTedadJoz, fldFeeJoz, fldFeeYekCarton, fldFeeKol, fldDarsadTakhfif,
            fldMablaghTakhfif, fldFeeVahed1BadAzTakhfif, fldFeeVahed2BadAzTakhfif, fldArzeshAfzode, fldFeeKolBadAzTakhfif, fldMablaghKhales,
            fldType, fldDate, fldTime, fldDateEngheza, fldEshantion, fldGhymatMasrafkonande, fldCodeMasterEshantion)
        SELECT @ShomareSanad, @ShomareFactor, fldCodeVasete, fldCodeVasete2, fldCodeTafsili, fldCodeUser, fldRadif,
            fldCodeAnbar, fldCodeKala, fldSharhKala, fldTedadCarton, fldTedadJoz, fldFeeJoz, fldFeeYekCarton, fldFeeKol, fldDarsadTakhfif,
            fldMablaghTakhfif, fldFeeVahed1BadAzTakhfif, fldFeeVahed2BadAzTakhfif, fldArzeshAfzode, fldFeeKolBadAzTakhfif, fldMablaghKhales,
            fldType, fldDate, fldTime, fldDateEngheza, fldEshantion, fldGheimatMasrafkonande, fldCodeMasterEshantion
        FROM @dtForoosh;
    SET @ShomareDaryaft = 0;
    SELECT @ShomareDaryaft = ISNULL(MAX(fldShomareDaryaft), 0) + 1 FROM tblDaryaft
        HAVING @lngMablaghNaghdDaryaft + @lngMablaghBankDaryaft + @lngMablaghBankDaryaft2 + @lngMablaghBankDaryaft3
            + @lngMablaghKolCheckHa + @lngMablaghTakhfifDaryaft > 0;
    INSERT INTO tblDaryaft (fldShomareDaryaft, fldShomareSanad, fldDate, fldCodeTafzili, fldSharh, fldNaghd, fldCodeMoinSandoogh, fldSharhNaghd,
            fldBank, fldCodeMoinBank, fldSharhBank, fldBank2, fldCodeMoinBank2, fldSharhBank2, fldBank3, fldCodeMoinBank3, fldSharhBank3,
            fldMablaghCheck, fldSharhCheck, fldTakhfif, fldSharhTakhfif, fldCodeVasete, fldNoeKhata)
        SELECT @ShomareDaryaft, @ShomareSanad, @fldDate, @fldCodeTafsili, @strSharhKoli, @lngMablaghNaghdDaryaft, @lngCodeSandoghDaryaft, @strSharhNaghd,
            @lngMablaghBankDaryaft, @lngCodeBankDaryaft, @strSharhBank, @lngMablaghBankDaryaft2, @lngCodeBankDaryaft2, @strSharhBank2,
            @lngMablaghBankDaryaft3, @lngCodeBankDaryaft3, @strSharhBank3, @lngMablaghKolCheckHa, @strSharhCheck,
            @lngMablaghTakhfifDaryaft, @strSharhTakhfif, @fldCodeVasete, ''
        WHERE @ShomareDaryaft > 0;
    INSERT INTO tblCheckeDaryafti (fldShomareDaryaft, fldShomareCheck, fldsayad, fldShaba, fldShomareHesab, fldDateSarResid, fldCodeBank,
            fldShobe, fldSharheDaryaft, fldMablagh, fldCodeSahebeCheck)
        SELECT @ShomareDaryaft, fldShomareCheck, fldSayand, fldShaba, fldShomareHesab, fldDateSarResid, fldCodeBank,
            fldShobe, fldSharheDaryaft, fldMablagh, fldCodeSahebeCheck
        FROM @dtCheckDaryafti WHERE @ShomareDaryaft > 0;
    SET @strResult = @ShomareFactor;
    SET @strResult2 = @ShomareDaryaft;
END
GO
