SELECT string_agg(DISTINCT name_staff, '・') FILTER (WHERE dt_batch BETWEEN CAST(@p2 AS timestamp) AND CAST(@p3 AS timestamp)) AS hayaban,
       string_agg(DISTINCT name_staff, '・') FILTER (WHERE dt_batch BETWEEN CAST(@p4 AS timestamp) AND CAST(@p5 AS timestamp)) AS osoban,
       string_agg(DISTINCT name_staff, '・') FILTER (WHERE dt_batch BETWEEN CAST(@p6 AS timestamp) AND CAST(@p7 AS timestamp)) AS sinyaban
FROM pulper_batch_lot
WHERE cd_pulper = CAST(@p13 AS integer)
