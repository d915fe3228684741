-- Sample data: physicians, items, stock and patient PAT001's consultation C001 with four
-- prescriptions (P01, P02 open for re-dispense, P03 expired, P04 not flagged). Loading it again
-- puts these rows back as they were and leaves other rows alone.

REPLACE INTO staff VALUES
  ('S001', 'CMP001', '陳大文', '陈大文', 'Chan Tai Man', 1, 'CL01'),
  ('S002', 'CMP002', '李志明', '李志明', 'Lee Chi Ming', 1, 'CL02'),
  ('S003', 'CMP003', '張美玲', '张美玲', 'Cheung Mei Ling', 0, 'CL01'),
  ('S004', '', '何小芳', '何小芳', 'Ho Siu Fong', 1, 'CL01');

REPLACE INTO herb VALUES
  ('H001', '黃芪', '農本方', '農本方濃縮中藥', 1, '克'),
  ('H002', '當歸', '農本方', '農本方濃縮中藥', 1, '克'),
  ('H003', '人參', '一方', '一方配方顆粒', 0, '包');

REPLACE INTO herb_stock VALUES
  ('CL01', 'H001', 100.0, 90.0, 10.0, 20.0),
  ('CL01', 'H002', 50.0, 45.0, 10.0, 20.0),
  ('CL02', 'H001', 5.0, 5.0, 10.0, 20.0);

REPLACE INTO function_info VALUES
  ('F01', '重配', '重配', 'Re-dispense'),
  ('F02', '處方', '处方', 'Prescription');

REPLACE INTO consultation VALUES ('C001', 'PAT001', '2026-12-01');

REPLACE INTO pres VALUES
  ('C001-P01', 'C001', 3, 1, 2, 5, '2099-12-31'),
  ('C001-P02', 'C001', 2, 1, NULL, 4, NULL),
  ('C001-P03', 'C001', 1, 1, 0, 5, '2020-01-01'),
  ('C001-P04', 'C001', 1, 0, NULL, 5, NULL);

REPLACE INTO pres_detail (pres_id, presDtl_order, herb_id, presDtl_name_tc, presDtl_name_sc, presDtl_name_en_lt, presDtl_name_en_py,
  presDtl_brand_tc, presDtl_brand_sc, presDtl_brand_en, presDtl_qty, presDtl_unit_tc, presDtl_unit_sc, presDtl_unit_en,
  presDtl_ratio, herb_disp_cost, herb_disp_total_cost, total_cost) VALUES
  ('C001-P01', 1, 'H001', '黃芪', '黄芪', 'Radix Astragali', 'Huang Qi', '農本方', '農本方', '農本方', 10.0, '克', '克', '克', '1', 0.50, 5.00, 15.00),
  ('C001-P01', 2, 'H002', '當歸', '当归', 'Radix Angelicae Sinensis', 'Dang Gui', '農本方', '農本方', '農本方', 5.0, '克', '克', '克', '1', 0.50, 2.50, 7.50),
  ('C001-P02', 1, 'H003', '人參', '人参', 'Radix Ginseng', 'Ren Shen', '一方', '一方', '一方', 1.0, '包', '包', '包', '1', 12.00, 12.00, 24.00),
  ('C001-P03', 1, 'H001', '黃芪', '黄芪', 'Radix Astragali', 'Huang Qi', '農本方', '農本方', '農本方', 8.0, '克', '克', '克', '1', 0.50, 4.00, 4.00),
  ('C001-P04', 1, 'H002', '當歸', '当归', 'Radix Angelicae Sinensis', 'Dang Gui', '農本方', '農本方', '農本方', 6.0, '克', '克', '克', '1', 0.50, 3.00, 3.00);
