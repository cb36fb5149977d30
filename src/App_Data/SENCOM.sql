CREATE TABLE SENCOM (c_hd NVARCHAR(10), c_id NVARCHAR(10), c_key NVARCHAR(10), c_data NVARCHAR(100), c_sdata NVARCHAR(100), c_ssdata NVARCHAR(100));
INSERT INTO SENCOM (c_hd, c_id, c_key, c_data, c_sdata, c_ssdata) VALUES
('50', '38', '5', '壱新', '2019/05/01', 'I'),
('50', '38', '6', '弐新', '2020/08/20', 'N');
