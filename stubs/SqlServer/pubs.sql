CREATE TABLE publishers (pub_id char(4) PRIMARY KEY, pub_name varchar(40));
CREATE TABLE titles (title_id varchar(6) PRIMARY KEY, title varchar(80) NOT NULL,
  pub_id char(4) REFERENCES publishers (pub_id), price money);
INSERT INTO publishers (pub_id, pub_name) VALUES
  ('0101', 'Harbor Lane Press'), ('0202', 'Kestrel Books'), ('0303', 'Northwind Maps'), ('0404', 'Quiet Hill Editions');
INSERT INTO titles (title_id, title, pub_id, price) VALUES
  ('HL1001', 'Tides of the North Sea', '0101', 19.99),
  ('HL1002', 'O''Neil''s Lighthouse', '0101', 12.5),
  ('HL1003', 'Salt and Rope', '0101', 7.25),
  ('KB2001', 'The Kestrel Field Guide', '0202', 24.95),
  ('KB2002', 'Birds at Dawn', '0202', 11),
  ('NM3001', 'Roads of the Old Kingdom', '0303', 35),
  ('NM3002', 'Rivers Drawn by Hand', '0303', 2.99),
  ('NM3003', 'Coastal Charts', '0303', NULL);
