-- Tables that the NSPR5030 queries read.

-- Daily figures: one row per shipment date and pulper (the report's header figures).
CREATE TABLE pulper_daily (
    dt_shipslip date NOT NULL,
    cd_pulper integer NOT NULL,
    ntanka numeric, ltanka numeric, agtanka numeric, bgtanka numeric, cgtanka numeric, getutanka numeric,
    nsuuryou integer, lsuuryou integer, agsuuryou integer, bgsuuryou integer, cgsuuryou integer, getusuuryou integer,
    nkingaku integer, lkingaku integer, agkingaku integer, bgkingaku integer, cgkingaku integer, getukingaku integer,
    a_seihintanka numeric, a_seihinkazu integer, a_seihingaku integer,
    b_seihintanka numeric, b_seihinkazu integer, b_seihingaku integer,
    c_seihintanka numeric, c_seihinkazu integer, c_seihingaku integer,
    seihintanka numeric, seihinkazu integer, seihingaku integer,
    a_std_money_product integer, b_seihinkijyun numeric, b_std_money_product integer,
    c_seihinkijyun numeric, c_std_money_product integer, seihinkijyun numeric, std_money_product integer,
    PRIMARY KEY (dt_shipslip, cd_pulper)
);

-- Batch lots: one row per waste-paper lot fed into a pulper batch.
CREATE TABLE pulper_batch_lot (
    dt_shipslip date NOT NULL,
    cd_pulper integer NOT NULL,
    no_batch integer NOT NULL,
    dt_batch timestamp NOT NULL,
    cd_grade integer,
    name_staff text,
    name_customer text,
    name_derivery text,
    name_product text,
    unit_price_product numeric,
    seihingread text,
    name_supplier text,
    name_shipment text,
    name_grade text,
    unit_price_wp numeric,
    weight_wp integer,
    money_wp integer,
    flg_lowplice integer,
    kijyungaku numeric,
    comment1 text,
    comment2 text
);
