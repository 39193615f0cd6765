SELECT DISTINCT dt_shipslip, @p8 AS cd_pulper,
       CAST(EXTRACT(YEAR FROM dt_shipslip) AS integer) AS dts_year,
       CAST(EXTRACT(MONTH FROM dt_shipslip) AS integer) AS dts_month,
       CAST(EXTRACT(DAY FROM dt_shipslip) AS integer) AS dts_day
FROM pulper_batch_lot
WHERE dt_shipslip BETWEEN CAST(@p10 AS date) AND CAST(@p11 AS date)
  AND (@p8 = '' OR cd_pulper = CAST(NULLIF(@p8, '') AS integer))
  AND (@p9 = '' OR cd_grade = CAST(NULLIF(@p9, '') AS integer))
ORDER BY dt_shipslip
