-- The consultation's image tables: one info row per image remark, one detail row per image file.
CREATE TABLE IF NOT EXISTS image_info (
    consult_no    text NOT NULL,
    reg_no        text,
    staff_name_tc text,
    staff_name_sc text,
    staff_name_en text,
    cmp_code      text,
    img_remark    text,
    create_by     text,
    create_dt     timestamp
);

CREATE TABLE IF NOT EXISTS image_dtl (
    consult_no text NOT NULL,
    staff_name text,
    cmp_code   text,
    img_path   text,
    create_by  text,
    create_dt  timestamp
);
