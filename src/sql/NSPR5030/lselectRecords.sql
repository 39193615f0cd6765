SELECT CAST(@p0 AS date) AS dt_shipslip, @p9 AS dts_year, @p10 AS dts_month, @p11 AS dts_day,
       d.ntanka, d.ltanka, d.agtanka, d.bgtanka, d.cgtanka, d.getutanka,
       d.nsuuryou, d.lsuuryou, d.agsuuryou, d.bgsuuryou, d.cgsuuryou, d.getusuuryou,
       d.nkingaku, d.lkingaku, d.agkingaku, d.bgkingaku, d.cgkingaku, d.getukingaku,
       d.a_seihintanka, d.a_seihinkazu, d.a_seihingaku,
       d.b_seihintanka, d.b_seihinkazu, d.b_seihingaku,
       d.c_seihintanka, d.c_seihinkazu, d.c_seihingaku,
       d.seihintanka, d.seihinkazu, d.seihingaku,
       d.a_std_money_product, d.b_seihinkijyun, d.b_std_money_product,
       d.c_seihinkijyun, d.c_std_money_product, d.seihinkijyun, d.std_money_product
FROM (SELECT 1) AS one
LEFT JOIN pulper_daily d ON d.dt_shipslip = CAST(@p0 AS date) AND d.cd_pulper = CAST(@p13 AS integer)
