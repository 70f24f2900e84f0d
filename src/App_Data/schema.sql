-- SQLite schema of the databases the services use: the Informix ERP tables (DefaultIFX) and the
-- SQL Server tables (DefaultSQL, CylatiaSQL) in one database. Dates are stored as text
-- 'yyyy-MM-dd HH:mm:ss'. A this_id INTEGER PRIMARY KEY takes the next number when 0 is inserted
-- through the Informix provider.

-- Retailers
CREATE TABLE debtors (debtor TEXT PRIMARY KEY, price_code TEXT, phone TEXT, region TEXT, acct_status TEXT, postcode TEXT);
CREATE TABLE dinfo (debtor TEXT PRIMARY KEY, store_name TEXT, store_addr1 TEXT, store_addr2 TEXT, store_addr3 TEXT, store_postcode TEXT);
CREATE TABLE postcode (postcode TEXT, state TEXT, town TEXT);
CREATE TABLE dpost (unique_code TEXT PRIMARY KEY, city TEXT, town TEXT, num_code TEXT);
CREATE TABLE web_debtors (debtor TEXT PRIMARY KEY, region TEXT, phone TEXT, acct_status TEXT, their_debtor TEXT);
CREATE TABLE web_dinfo (debtor TEXT PRIMARY KEY, store_name TEXT, store_addr1 TEXT, store_addr2 TEXT, store_addr3 TEXT, store_postcode TEXT);
CREATE TABLE zemail (account TEXT PRIMARY KEY, web_email TEXT, web_url TEXT);

-- Warranty registration
CREATE TABLE web_warranty (this_id INTEGER PRIMARY KEY, month_purchase TEXT, year_purchase TEXT, store_purchase TEXT, city_purchase TEXT,
  state_purchase TEXT, sales_person TEXT, product_name TEXT, product_serial TEXT, prod_combination TEXT, price_purchase DECIMAL(10,2),
  title TEXT, first_name TEXT, initials TEXT, last_name TEXT, address TEXT, suburb TEXT, city TEXT, state TEXT, postcode TEXT, country TEXT,
  email TEXT, q1_answer TEXT, q1_other TEXT, q2_answer TEXT, q2_other TEXT, q3_answer TEXT, q4_1_answer TEXT, q4_2_answer TEXT,
  q4_3_answer TEXT, q4_4_answer TEXT, q4_5_answer TEXT, q4_6_answer TEXT, q4_7_answer TEXT, q4_8_answer TEXT, q4_other TEXT,
  q5_1_answer TEXT, q5_2_answer TEXT, q5_3_answer TEXT, q6_you_answer TEXT, q6_other TEXT, q6_3_you_answer TEXT, q6_4_you_answer TEXT,
  q6_5_you_answer TEXT, q6_6_you_answer TEXT, q6_7_you_answer TEXT, q6_8_you_answer TEXT, q6_9_you_answer TEXT, q6_9_you_other TEXT,
  q6_spouse_answer TEXT, q6_2_spouse_answer TEXT, q6_3_spouse_answer TEXT, q6_4_spouse_answer TEXT, q6_5_spouse_answer TEXT,
  q6_6_spouse_answer TEXT, q6_7_spouse_answer TEXT, q6_8_spouse_answer TEXT, q6_9_spouse_answer TEXT, q6_9_spouse_other TEXT,
  q7_answer TEXT, q8_answer TEXT, q9_answer TEXT, q10_answer TEXT, q10_other TEXT, q11_answer TEXT, q11_other TEXT, q12_answer TEXT,
  date_submit DATETIME, ip_address TEXT);

-- Shipments and purchase orders
CREATE TABLE shp_shipments (shipping_ref TEXT PRIMARY KEY, shipment_date DATETIME, shipment_status TEXT, freight_fwd TEXT, eta_port TEXT,
  vessel TEXT, credtr TEXT, supplier_pi TEXT);
CREATE TABLE shp_status_log (this_id INTEGER PRIMARY KEY, shipping_ref TEXT, credtr TEXT, old_status TEXT, new_status TEXT, chg_date TEXT,
  chg_user TEXT, chg_time TEXT, document TEXT);
CREATE TABLE poorders (order_no TEXT PRIMARY KEY, order_date DATETIME, order_status TEXT, followup_comments TEXT, credtr TEXT);
CREATE TABLE polineitems (shipping_ref TEXT, line_no INTEGER NOT NULL, our_ref TEXT, product TEXT, extra_desc1 TEXT, extra_desc2 TEXT,
  extra_desc5 TEXT, qty_supplied INTEGER NOT NULL, notes TEXT, credtr TEXT, order_date DATETIME);

-- Orders
CREATE TABLE oinvoices (invoice TEXT PRIMARY KEY, debtor TEXT, reference TEXT, order_status TEXT, carrier TEXT, store TEXT);
CREATE TABLE onotes (account TEXT, major TEXT, minor TEXT, note1 TEXT);
CREATE TABLE olineitems (claim_rate FLOAT, claim_type TEXT, claim_value FLOAT, cost FLOAT, debtor TEXT, disc_group TEXT, disc_rate FLOAT,
  disc_type TEXT, disc_value FLOAT, fe_code TEXT, fe_price FLOAT, fe_rate FLOAT, fe_value FLOAT, inv_date DATETIME, inv_line INTEGER,
  inv_unique INTEGER, invoice TEXT, komment TEXT, location TEXT, normal_price FLOAT, pack TEXT, price FLOAT, product TEXT, qty_ordered FLOAT,
  qty_sold FLOAT, shipment_serial TEXT, stock_code TEXT, stock_quantity FLOAT, store TEXT, tax FLOAT, tax_rate FLOAT, this_id INTEGER,
  value FLOAT, volume FLOAT, weight FLOAT);
CREATE TABLE obill (bill_item INTEGER, cost_each FLOAT, description TEXT, due_date DATETIME, inv_line INTEGER, inv_unique INTEGER,
  invoice TEXT, komment TEXT, last_cost FLOAT, location TEXT, qty_required FLOAT, raw_material TEXT, this_id INTEGER);
CREATE TABLE ostatus_log (invoice TEXT, debtor TEXT, old_status TEXT, new_status TEXT, chg_date TEXT, chg_user TEXT, chg_time TEXT);

-- Products and fabrics
CREATE TABLE oproduct (product TEXT PRIMARY KEY, description TEXT, alpha_lookup TEXT, pack_qty INTEGER);
CREATE TABLE isupplier (supp_code TEXT, supp_description TEXT, product TEXT, cubic FLOAT, obsolete TEXT, credtr TEXT);
CREATE TABLE istock (product TEXT PRIMARY KEY, weight FLOAT, serial_option TEXT);
CREATE TABLE ibill (this_id INTEGER PRIMARY KEY, product TEXT, raw_material TEXT, qty_required INTEGER);
CREATE TABLE isku (product TEXT, cover TEXT, cust_description TEXT, cust_cover TEXT, cust_range TEXT, sku TEXT, barcode TEXT,
  dimensions TEXT, volume TEXT, weight TEXT);
CREATE TABLE x02_fabric (product TEXT PRIMARY KEY, name TEXT, colour TEXT, material TEXT, range TEXT);
CREATE TABLE x02_fabspec (product TEXT, care_label TEXT, type TEXT, care_type TEXT, base_1 TEXT, base_2 TEXT, pile_1 TEXT, pile_2 TEXT,
  pile_3 TEXT, pile_4 TEXT, b_nm1 TEXT, b_nm2 TEXT, name_1 TEXT, name_2 TEXT, name_3 TEXT, name_4 TEXT, pcb1 INTEGER, pcb2 INTEGER,
  pc_1 INTEGER, pc_2 INTEGER, pc_3 INTEGER, pc_4 INTEGER);
CREATE TABLE x02_roll_master (roll_code TEXT PRIMARY KEY, avail_meters FLOAT, colour TEXT, die_lot TEXT, location TEXT, marking TEXT,
  meters FLOAT, mill TEXT, name TEXT, po_number TEXT, rec_date DATETIME, rec_meters FLOAT, rec_yards FLOAT, status TEXT, supplier TEXT);
CREATE TABLE mace_header (next_ibatch INTEGER);

-- Warehouse
CREATE TABLE mace_param (key1 TEXT, key2 TEXT);
CREATE TABLE iuser_info (user_year_no INTEGER, user_period INTEGER);
CREATE TABLE ion_hand (shipment_serial TEXT NOT NULL, product TEXT NOT NULL, year_no INTEGER NOT NULL, period INTEGER NOT NULL,
  description TEXT, qty_on_hand INTEGER, qty_committed INTEGER, location TEXT, store TEXT,
  PRIMARY KEY (shipment_serial, product, year_no, period));
CREATE TABLE ion_hand_move (shipment_serial TEXT, product TEXT, description TEXT, move_type TEXT, move_date DATETIME, move_time TEXT,
  new_location TEXT, move_user TEXT, old_location TEXT, barcode TEXT);
CREATE TABLE x02_cont_load (barcode TEXT PRIMARY KEY, invoice TEXT, acode TEXT, mcode TEXT, material TEXT, location TEXT, line INTEGER,
  load_cont TEXT, load_date DATETIME, load_time TEXT, load_who TEXT, load_seq INTEGER, no_of_packs INTEGER, debtor TEXT);
CREATE TABLE x02_zapped (this_id INTEGER, barcode TEXT, location TEXT, inv_location TEXT, inv_store TEXT, zap_date DATETIME,
  zap_time TEXT, zap_user TEXT);
CREATE TABLE x02_zap_log (barcode TEXT, location TEXT, inv_location TEXT, zap_date DATETIME, zap_time TEXT, zap_user TEXT);
CREATE TABLE oruns (run_id TEXT, invoice TEXT, check_flag TEXT, run_date DATETIME, run_carrier1 TEXT, run_carrier3 TEXT, checked TEXT,
  this_id INTEGER, no_packs INTEGER);
CREATE TABLE x02_truck_load (run_id TEXT, barcode TEXT, invoice TEXT, shipment_serial TEXT, acode TEXT, mcode TEXT, material TEXT,
  debtor TEXT, carrier TEXT, load_seq INTEGER, pack_date TEXT, pack_time TEXT);
CREATE TABLE x02_container (container TEXT PRIMARY KEY, vessel TEXT, store TEXT, eta_date DATETIME, status TEXT, destination TEXT);
CREATE TABLE x02_manifest (this_id INTEGER, invoice TEXT, product TEXT, pre_ship TEXT, ship_date DATETIME, debtor TEXT, store TEXT,
  carrier TEXT, reference TEXT, container TEXT, status TEXT, komment TEXT, vessel TEXT, eta_date TEXT, port TEXT, destination TEXT);
CREATE TABLE x02_stktake (reference TEXT, sdate DATETIME, stime TEXT, invoice TEXT, location TEXT, line INTEGER, item INTEGER,
  bitem INTEGER, product TEXT, user TEXT, lqty FLOAT, lcost FLOAT, bqty FLOAT, bcost FLOAT, bline INTEGER);
CREATE TABLE x02_prod_stocktake (reference TEXT, sdate DATETIME, stime TEXT, invoice TEXT, location TEXT, line INTEGER, item INTEGER,
  bline INTEGER, bitem INTEGER, pitem INTEGER, barcode TEXT, product TEXT, user TEXT, lqty FLOAT, lcost FLOAT, bqty FLOAT, bcost FLOAT,
  date_entered DATETIME, time_entered TEXT);
