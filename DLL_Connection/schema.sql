-- 圖片資料: 每張圖一列
CREATE TABLE IF NOT EXISTS image_data (
    consult_id VARCHAR(50) NOT NULL,
    img_id VARCHAR(50) NOT NULL PRIMARY KEY,
    img_name VARCHAR(255),
    img_path VARCHAR(500),
    img_ori_path VARCHAR(500)
);
