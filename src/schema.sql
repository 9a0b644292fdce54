-- The database that the plug-in prints from: stores, transfer-out headers and their lines, and the
-- stored function that gives a store's details. Safe to load again.
CREATE TABLE IF NOT EXISTS stores (
    code integer PRIMARY KEY,
    store_name text NOT NULL,
    brand_name text NOT NULL DEFAULT '',
    address1 text NOT NULL DEFAULT '',
    address2 text NOT NULL DEFAULT '',
    address3 text NOT NULL DEFAULT '',
    land_line text NOT NULL DEFAULT '',
    tin_number text NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS transfer_outs (
    from_store integer NOT NULL REFERENCES stores,
    transfer_date date NOT NULL,
    number integer NOT NULL,
    series text NOT NULL,
    to_store integer NOT NULL REFERENCES stores,
    validity integer NOT NULL DEFAULT 0, -- 1 = cancelled
    PRIMARY KEY (from_store, transfer_date, number)
);

CREATE TABLE IF NOT EXISTS transfer_out_lines (
    from_store integer NOT NULL,
    transfer_date date NOT NULL,
    number integer NOT NULL,
    line_no integer NOT NULL,
    pack_no integer NOT NULL,
    ean_code text NOT NULL DEFAULT '',
    product_code text NOT NULL,
    product_name text NOT NULL,
    alternate_codes text NOT NULL DEFAULT '',
    purchase_unit integer NOT NULL DEFAULT 1,
    quantity integer NOT NULL,
    unit_description text NOT NULL DEFAULT '',
    mrp numeric(12, 2) NOT NULL,
    tax_description text NOT NULL DEFAULT '',
    amount numeric(12, 2) NOT NULL,
    PRIMARY KEY (from_store, transfer_date, number, line_no),
    FOREIGN KEY (from_store, transfer_date, number) REFERENCES transfer_outs ON DELETE CASCADE
);

CREATE OR REPLACE FUNCTION ssp_GetStoreDetails4PrintOut(p_store_code text) RETURNS text
LANGUAGE plpgsql AS $$
DECLARE
    result text;
BEGIN
    SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
               address1 AS "Address1", address2 AS "Address2", address3 AS "Address3",
               land_line AS "LandLine", brand_name AS "StoreBrandName", store_name AS "StoreName",
               tin_number AS "TINNumber")))::text
      INTO result FROM stores WHERE code::text = p_store_code;
    IF result IS NULL THEN
        RAISE EXCEPTION 'No store with code %', p_store_code;
    END IF;
    RETURN result;
END
$$;
