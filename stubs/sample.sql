-- Sample data to print from: three stores and transfer TO125 of 1 December 2026 from store 1 to
-- store 2, with lines in two packs. Loading it again changes nothing.
INSERT INTO stores (code, store_name, brand_name, address1, address2, address3, land_line, tin_number) VALUES
    (1, 'Harbour Street Store', 'Harbour Goods', '12 Quay Road', 'Dockside', 'Port Town', '0441-200300', 'TIN0001'),
    (2, 'Hill Top Store', '', '4 Summit Lane', 'Upper Vale', '', '0441-200400', 'TIN0002'),
    (3, 'Lake Side Store', 'Null', '9 Shore Walk', '', '', '', '')
ON CONFLICT DO NOTHING;
INSERT INTO transfer_outs (from_store, transfer_date, number, series, to_store) VALUES
    (1, '2026-12-01', 125, 'TO', 2)
ON CONFLICT DO NOTHING;
INSERT INTO transfer_out_lines (from_store, transfer_date, number, line_no, pack_no, ean_code, product_code,
        product_name, alternate_codes, quantity, unit_description, mrp, tax_description, amount) VALUES
    (1, '2026-12-01', 125, 1, 1, '89012345', '1001', 'Cotton Towel', 'CT-1', 3, 'Pcs', 40, 'GST 5%', 108),
    (1, '2026-12-01', 125, 2, 1, '89012346', '1002', 'Soap Bar', 'SB-2', 2, 'Pcs', 15, 'GST 12%', 27),
    (1, '2026-12-01', 125, 3, 2, '89012347', '1003', 'Steel Bucket', 'BK-3', 1, 'Pcs', 250, 'GST 18%', 212.5)
ON CONFLICT DO NOTHING;
