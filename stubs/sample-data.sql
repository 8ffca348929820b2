-- Sample documents of every kind the page tells apart, and the menu units it looks for ({分局大額再簽請示} left out on purpose).
INSERT INTO actMain VALUES (115, 1, 'A1150001', NULL, NULL, 'Prod'), (115, 2, 'A1150002', NULL, NULL, 'Case'),
  (115, 3, 'A1150003', NULL, NULL, 'TCase'), (115, 4, 'A1150004', NULL, NULL, 'Other'), (115, 5, 'A1150005', NULL, NULL, 'TOther'),
  (115, 6, 'A1150006', NULL, NULL, 'Case1'), (115, 7, 'A1150007', NULL, NULL, 'Trl1'), (115, 8, 'A1150008', 'T1150001', NULL, 'Other'),
  (115, 9, 'A1150009', NULL, 'S1150001', 'Prod'), (115, 10, 'A1150010', NULL, NULL, 'Prod');
INSERT INTO actMain1 VALUES (115, 2, 1, 'Case1'), (115, 10, 1, NULL);
INSERT INTO sysMenuBase VALUES (11, 'Act/ActTempPay.aspx', '{動支暫付核銷}'), (12, 'Act/OtherTempPay.aspx', '{其他費用暫付核銷}'),
  (13, 'Act/BranchTempPay.aspx', '{分局大額簽文暫付核銷}'), (21, 'Act/ActPay.aspx', '{動支簽證核銷}'),
  (22, 'Act/OtherPay.aspx', '{其他費用核銷}'), (23, 'Act/BranchPay.aspx', '{分局大額簽文核銷}'), (24, 'Act/TravelPay.aspx', '{國內旅費結報作業}'),
  (31, 'Act/ActReSign.aspx', '{動支簽證再簽請示}'), (41, 'Act/OtherEdit.aspx', '{其他費用報支作業}'), (42, 'Act/ActEdit.aspx', '{簽證登錄作業}');
