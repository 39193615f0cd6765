SELECT cd_pulper, no_batch, name_staff, name_customer, name_derivery, name_product,
       unit_price_product, seihingread, name_supplier, name_shipment, name_grade,
       unit_price_wp, weight_wp, money_wp, flg_lowplice, kijyungaku, comment1, comment2
FROM pulper_batch_lot
WHERE dt_shipslip = CAST(@p0 AS date)
  AND (@p1 = '' OR cd_pulper = CAST(NULLIF(@p1, '') AS integer))
  AND (@p2 = '' OR cd_grade = CAST(NULLIF(@p2, '') AS integer))
ORDER BY cd_pulper, no_batch
