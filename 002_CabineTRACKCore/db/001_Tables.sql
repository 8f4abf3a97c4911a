-- CabineTRACK database: tables (T-SQL, batches split by GO).
CREATE SCHEMA cabinetrack
GO

-- Station table; the Core's DBManager names it StationConfig, the UI's DBManager tActiveStations.
CREATE TABLE dbo.StationConfig (
    Name nvarchar(50) NULL,
    SerialNumber nvarchar(50) NULL,
    IPAddress nvarchar(50) NOT NULL DEFAULT '',
    StationNumber int NOT NULL DEFAULT 0,
    AuthToken nvarchar(100) NULL,
    AuthTimestamp datetime NULL,
    ActivationKey nvarchar(1300) NULL,
    LicenseKey nvarchar(1300) NULL,
    CreationDate datetime NULL
)
GO

CREATE SYNONYM dbo.tActiveStations FOR dbo.StationConfig
GO

CREATE TABLE dbo.tLog (
    Timestamp datetime NULL,
    Level int NULL,
    Message nvarchar(max) NULL
)
GO

-- One row per order line, read by bar code or tag.
CREATE TABLE dbo.tDailyRecord (
    bar_code nvarchar(255) NULL,
    listnum nvarchar(255) NULL,
    kitchennum nvarchar(255) NULL,
    linenum int NULL,
    door_style nvarchar(255) NULL,
    profile nvarchar(255) NULL,
    wood nvarchar(255) NULL,
    stain nvarchar(255) NULL,
    descrip nvarchar(255) NULL,
    notes nvarchar(255) NULL,
    quantity int NULL,
    thck_hght float NULL,
    wdth_dpth float NULL,
    length float NULL,
    sort_code nvarchar(255) NULL,
    cab_nmbr int NULL,
    raised_panel_drawers nvarchar(10) NULL,
    overlay nvarchar(255) NULL,
    Laminate_Color nvarchar(255) NULL,
    PanelWidth float NULL,
    PanelHeight float NULL,
    PanelWidth2 float NULL,
    PanelHeight2 float NULL,
    Double_Panel_Code nvarchar(255) NULL,
    Bar_Code_Linenum nvarchar(255) NULL,
    station_num int NULL,
    scan_date datetime NULL,
    scan_time nvarchar(255) NULL,
    print_precedence int NULL,
    ar_sq nvarchar(255) NULL,
    bar_code2 nvarchar(255) NULL,
    visualind nvarchar(255) NULL,
    sub2kitchennum nvarchar(255) NULL,
    tag_id nvarchar(255) NULL,
    f_option_01 nvarchar(255) NULL,
    f_option_02 nvarchar(255) NULL,
    f_option_03 nvarchar(255) NULL,
    f_option_04 nvarchar(255) NULL,
    f_option_05 nvarchar(255) NULL,
    f_option_06 nvarchar(255) NULL,
    f_option_07 nvarchar(255) NULL,
    f_option_08 nvarchar(255) NULL,
    f_option_09 nvarchar(255) NULL,
    f_option_10 nvarchar(255) NULL,
    f_option_11 nvarchar(255) NULL,
    f_option_12 nvarchar(255) NULL,
    f_option_13 nvarchar(255) NULL,
    f_option_14 nvarchar(255) NULL,
    f_option_15 nvarchar(255) NULL,
    f_option_16 nvarchar(255) NULL,
    f_option_17 nvarchar(255) NULL,
    f_option_18 nvarchar(255) NULL,
    f_option_19 nvarchar(255) NULL,
    f_option_20 nvarchar(255) NULL,
    f_option_21 nvarchar(255) NULL,
    f_option_22 nvarchar(255) NULL,
    f_option_23 nvarchar(255) NULL,
    f_note_01 nvarchar(255) NULL,
    f_note_02 nvarchar(255) NULL,
    f_note_03 nvarchar(255) NULL,
    f_note_04 nvarchar(255) NULL,
    f_note_05 nvarchar(255) NULL,
    f_note_06 nvarchar(255) NULL,
    item_class nvarchar(255) NULL,
    cust_no nvarchar(255) NULL,
    run_no int NULL,
    label_no int NULL,
    s_order int NULL,
    seq int NULL,
    comp_type nvarchar(10) NULL,
    more_options bit NULL,
    pinner_code nvarchar(255) NULL,
    char900 nvarchar(10) NULL,
    cart nvarchar(255) NULL,
    section nvarchar(255) NULL,
    position nvarchar(255) NULL,
    orphan bit NULL,
    create_date datetime NULL,
    assembly nvarchar(255) NULL,
    pnltype nvarchar(255) NULL,
    pnlprf nvarchar(255) NULL,
    railtype nvarchar(255) NULL,
    stiletype nvarchar(255) NULL,
    clamp bit NULL,
    stilelen float NULL,
    raillen float NULL,
    cab_seq nvarchar(255) NULL,
    Prod_list nvarchar(255) NULL,
    div nvarchar(255) NULL,
    area nvarchar(255) NULL,
    c_type nvarchar(255) NULL,
    cartno int NULL,
    sectionno int NULL,
    slotno int NULL,
    R4upd bit NULL,
    user_def5 nvarchar(255) NULL,
    AppMoulding bit NULL
)
GO

-- Station configuration, one column per FN_Station member.
CREATE TABLE dbo.tStation (
    Num int NULL,
    Name nvarchar(255) NULL,
    act nvarchar(10) NULL,
    his nvarchar(10) NULL,
    Mlog1 nvarchar(10) NULL,
    Mlog2 nvarchar(10) NULL,
    Mchar1 nvarchar(255) NULL,
    Mchar2 nvarchar(255) NULL,
    Mint1 int NULL,
    Mint2 int NULL,
    ware_house nvarchar(255) NULL,
    Location nvarchar(255) NULL,
    listItem01 nvarchar(255) NULL,
    listItem02 nvarchar(255) NULL,
    listItem03 nvarchar(255) NULL,
    listItem04 nvarchar(255) NULL,
    listItem05 nvarchar(255) NULL,
    listItem06 nvarchar(255) NULL,
    listItem07 nvarchar(255) NULL,
    listItem08 nvarchar(255) NULL,
    listItem09 nvarchar(255) NULL,
    listItem10 nvarchar(255) NULL,
    listItem11 nvarchar(255) NULL,
    listItem12 nvarchar(255) NULL,
    listItem13 nvarchar(255) NULL,
    listItem14 nvarchar(255) NULL,
    listItem15 nvarchar(255) NULL,
    listItem16 nvarchar(255) NULL,
    listItem17 nvarchar(255) NULL,
    listItem18 nvarchar(255) NULL,
    listItem19 nvarchar(255) NULL,
    listItem20 nvarchar(255) NULL,
    WaitMsg nvarchar(255) NULL,
    createby nvarchar(255) NULL,
    createdate datetime NULL,
    createtime int NULL,
    modifyby nvarchar(255) NULL,
    modifydate datetime NULL,
    modifytime int NULL,
    remake nvarchar(10) NULL,
    rework nvarchar(10) NULL,
    Associate nvarchar(10) NULL,
    char900 nvarchar(10) NULL,
    barcode nvarchar(255) NULL,
    reject nvarchar(10) NULL,
    Mlog3 nvarchar(10) NULL,
    stn_prt_name nvarchar(255) NULL,
    lbl_01 nvarchar(255) NULL,
    lbl_02 nvarchar(255) NULL,
    lbl_03 nvarchar(255) NULL,
    lbl_04 nvarchar(255) NULL,
    lbl_05 nvarchar(255) NULL,
    lbl_06 nvarchar(255) NULL,
    lbl_07 nvarchar(255) NULL,
    lbl_08 nvarchar(255) NULL,
    lbl_09 nvarchar(255) NULL,
    lbl_10 nvarchar(255) NULL,
    lbl_11 nvarchar(255) NULL,
    lbl_12 nvarchar(255) NULL
)
GO

CREATE TABLE dbo.tWhyReason (
    Why nvarchar(20) NOT NULL,
    Description nvarchar(255) NULL
)
GO

-- One row per cart slot; a slot holds the bar code and tag of the record put in it.
CREATE TABLE dbo.tSpaceAvailable (
    cartno int NOT NULL,
    sectionno int NOT NULL,
    slotno int NOT NULL,
    Bar_Code nvarchar(255) NULL,
    tag_id nvarchar(255) NULL
)
GO

CREATE TABLE dbo.tInterfaceBarcode (
    Bar_Code nvarchar(50) NULL,
    StationNum int NULL,
    Bar_Code2 nvarchar(50) NULL,
    visualind nvarchar(50) NULL,
    Scan_Date datetime NULL,
    Result nvarchar(50) NULL,
    SPart nvarchar(50) NULL,
    tag_id nvarchar(50) NULL
)
GO

CREATE TABLE dbo.tInterfaceReason (
    Bar_Code nvarchar(50) NULL,
    Scan_Date datetime NULL,
    Scan_Time nvarchar(50) NULL,
    visualind nvarchar(50) NULL,
    StationNum int NULL,
    Manual_Override int NULL,
    Calibrate nvarchar(50) NULL,
    Err_Process nvarchar(50) NULL,
    Bar_Code2 nvarchar(50) NULL,
    tag_id nvarchar(50) NULL
)
GO

-- Posts per station, with the consolidation flags of the last post.
CREATE TABLE dbo.tPostCount (
    StationRef bigint NOT NULL,
    ConsolidateByBIN bit NULL,
    ConsolidateBinSequence bit NULL,
    ConsolidateBySku bit NULL,
    ConsolidateByLot bit NULL,
    ConsolidateByTagFlag bit NULL,
    PostCount int NOT NULL,
    LastPost datetime NULL
)
GO
