-- The tests' rows: store 2 sends bill IS 118 of 2017-06-09 to store 3.
INSERT INTO Setup VALUES ('Vellelia Pharma');
INSERT INTO City VALUES (1, 'Kochi'), (2, 'Thrissur');
INSERT INTO Store VALUES (2, 'Main Store', 'Vellelia Medicals', 'MG Road', 'Ernakulam', 'Near Park', 1, '682011', 'DL-22', 'TIN-22'),
    (3, 'Branch Store', NULL, 'Round South', 'Swaraj', 'East Fort', 2, '680001', 'DL-33', 'TIN-33');
INSERT INTO Option4Store VALUES (1, 1, 2, '2'), (1, 2, 2, '0'), (1, 3, 2, '10'), (2, 61, 2, '3');
UPDATE OptionParameter SET ParameterValue = '5' WHERE ParameterKey = 'ForwardFeed';
INSERT INTO ISBillHeader VALUES (1, 2, 'IS', 118, '2017-06-09', '10:30', 3, 'admin');
INSERT INTO ISBillDetail VALUES
    (1, 1, 'Zincovit', 'APX', 'ZB12', '2019-08-15', 120, 150, 130, 10, 20, 260, 31.2, 0, '12%', 'G', 'R1'),
    (1, 2, 'Amoxil 500', 'GSK', 'AX9', '2018-12-31', 60, 80, 70, 10, 10, 70, 8.4, 1.4, '12%', 'G', 'R2'),
    (1, 3, 'Crocin', 'GSK', 'CR5', NULL, 15, 20, 18, 1, 5, 90, 4.5, 0, '5%', 'G', NULL);
