Insert Into codDepartName Values ('D01', '總務處'), ('D02', '研發處');
Insert Into codPlanCode Values (115, 'P1', '行政計畫', 'D01'), (115, 'P2', '研發計畫', 'D02');
Insert Into codOutlayCode Values (115, 'O11', '辦公費', 'P1'), (115, 'O12', '旅費', 'P1'), (115, 'O21', '設備費', 'P2');
Insert Into codAccKind Values ('A', '經常門'), ('B', '資本門');
Insert Into codBgtSource Values (115, 'S1', '公務預算'), (115, 'S2', '基金'), (114, 'S9', '舊基金');
Insert Into codStaff Values ('E01', '王小明', 'D01'), ('E02', '李小華', 'D02');
Insert Into actMain (acmYear, acmNo, acmMonth, acmDay, acmWordNum, acmKidNum, acmMemo, acmWorkUnitNo, acmBgtUnitNo, acmEmpNo, acmProdVisaKind) Values
    (115, 1, 12, 5, '1150001', 'Prod', '文具採購', 'D01', 'D01', 'E01', '0'),
    (115, 2, 12, 10, '1150002', 'Prod', '出差旅費', 'D02', 'D02', 'E02', '0'),
    (115, 3, 11, 20, '1150003', 'Prod', '十一月辦公費', 'D01', 'D01', 'E01', '0'),
    (115, 4, 12, 15, '1150004', 'Other', '雜支', 'D01', 'D01', 'E01', '0'),
    (115, 5, 12, 18, '1150005', 'Prod', '設備採購', 'D01', 'D02', 'E01', '1');
Insert Into actVisa Values
    (115, 1, 1, '文具', 'P1', 'O11', 115, 1000, 'A', 'S1', '0'),
    (115, 1, 2, '文具運費', 'P1', 'O12', 115, 500, 'A', 'S1', '0'),
    (115, 2, 1, '差旅', 'P2', 'O21', 115, 3000, 'B', 'S2', '1'),
    (115, 3, 1, '辦公費', 'P1', 'O11', 115, 800, 'A', 'S1', '0'),
    (115, 4, 1, '雜支', 'P1', 'O11', 115, 200, 'A', 'S1', '0'),
    (115, 5, 1, '設備', 'P2', 'O21', 115, 9000, 'B', 'S1', '0');
Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMemo, acpPayName, acpProdVisaKind, acpFKDetailNo) Values
    (115, 2, 115, 1, 12, 12, '差旅付款', '李小華', '0', 'F001'),
    (115, 2, 115, 2, 12, 14, '差旅尾款', '李小華', '0', 'F002'),
    (115, 4, 115, 1, 12, 16, '雜支付款', '王小明', '0', 'F003');
Insert Into actPayVisa (acmYear, acmNo, acvNo, acpPayYear, acpPayNo, acvSubNo, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvMoney, acvAccKind, acvBgtSourceCode, acvPrePayFlag) Values
    (115, 2, 1, 115, 1, 1, '差旅', 'P2', 'O21', 115, 2000, 'B', 'S2', '1'),
    (115, 2, 1, 115, 2, 1, '差旅尾款', 'P2', 'O21', 115, 1000, 'B', 'S2', '1'),
    (115, 4, 1, 115, 1, 1, '雜支', 'P1', 'O11', 115, 150, 'A', 'S1', '0'),
    (115, 4, 1, 115, 1, 2, '雜支運費', 'P1', 'O12', 115, 50, 'A', 'S1', '0');
