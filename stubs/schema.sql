-- Stand-in for the chart program's database cs2002: the tables selriNia reads and writes, with
-- only the columns it uses. Text columns are NOT NULL DEFAULT '' (the code reads them as
-- strings). gdsenddata is not here: the program creates it itself. At the end, a small clinic.
CREATE DATABASE IF NOT EXISTS cs2002 CHARACTER SET utf8mb4;
USE cs2002;

-- patients
CREATE TABLE IF NOT EXISTS wj (
  wj_auto INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  wj_chart VARCHAR(8) NOT NULL DEFAULT '', wj_suname VARCHAR(50) NOT NULL DEFAULT '',
  wj_csuname VARCHAR(50) NOT NULL DEFAULT '', wj_jumin VARCHAR(128) NOT NULL DEFAULT '',
  wj_tel VARCHAR(20) NOT NULL DEFAULT '', wj_post VARCHAR(10) NOT NULL DEFAULT '',
  wj_bunji VARCHAR(100) NOT NULL DEFAULT '', wj_gongje VARCHAR(50) NOT NULL DEFAULT '',
  wj_fymd VARCHAR(8) NOT NULL DEFAULT '', wj_lymd VARCHAR(8) NOT NULL DEFAULT '',
  wj_chamgo VARCHAR(100) NOT NULL DEFAULT '', wj_kwamok VARCHAR(2) NOT NULL DEFAULT '',
  wj_jinchal VARCHAR(10) NOT NULL DEFAULT '', wj_xray VARCHAR(10) NOT NULL DEFAULT '',
  wj_ibdc VARCHAR(10) NOT NULL DEFAULT '', wj_wedc VARCHAR(10) NOT NULL DEFAULT '',
  wj_mansung VARCHAR(20) NOT NULL DEFAULT '', wj_username VARCHAR(20) NOT NULL DEFAULT '',
  wj_hptel VARCHAR(20) NOT NULL DEFAULT '', wj_email VARCHAR(50) NOT NULL DEFAULT '',
  wj_hanbang VARCHAR(10) NOT NULL DEFAULT '', wj_etc1 VARCHAR(50) NOT NULL DEFAULT '',
  wj_etc2 VARCHAR(50) NOT NULL DEFAULT '', wj_etc3 VARCHAR(50) NOT NULL DEFAULT '',
  wj_um VARCHAR(10) NOT NULL DEFAULT '', wj_black VARCHAR(10) NOT NULL DEFAULT '',
  wj_memo VARCHAR(100) NOT NULL DEFAULT '', wj_wekuk VARCHAR(10) NOT NULL DEFAULT '',
  wj_birthday VARCHAR(8) NOT NULL DEFAULT '', wj_etc4 VARCHAR(50) NOT NULL DEFAULT '',
  wj_etc5 VARCHAR(50) NOT NULL DEFAULT '', wj_etc6 VARCHAR(50) NOT NULL DEFAULT '',
  wj_etc7 VARCHAR(50) NOT NULL DEFAULT '', wj_etc8 VARCHAR(50) NOT NULL DEFAULT '',
  wj_juso VARCHAR(100) NOT NULL DEFAULT '', wj_ptseq VARCHAR(20) NOT NULL DEFAULT '',
  wj_etc9 VARCHAR(50) NOT NULL DEFAULT '', wj_etc10 VARCHAR(50) NOT NULL DEFAULT '',
  wj_etc13 VARCHAR(50) NOT NULL DEFAULT '', wj_etc14 VARCHAR(50) NOT NULL DEFAULT '',
  wj_etc15 VARCHAR(50) NOT NULL DEFAULT '', wj_enctype VARCHAR(10) NOT NULL DEFAULT '',
  wj_sex VARCHAR(1) NOT NULL DEFAULT ''
);

-- copies of wj rows, one per change
CREATE TABLE IF NOT EXISTS wjlog LIKE wj;
ALTER TABLE wjlog DROP PRIMARY KEY, MODIFY wj_auto INT NOT NULL DEFAULT 0,
  ADD wj_logauto INT NOT NULL AUTO_INCREMENT PRIMARY KEY FIRST,
  ADD wj_logtime VARCHAR(14) NOT NULL DEFAULT '' AFTER wj_logauto,
  ADD wj_chk INT NOT NULL DEFAULT 0, ADD wj_comname VARCHAR(50) NOT NULL DEFAULT '';

-- insurance records of a patient
CREATE TABLE IF NOT EXISTS bh (
  bh_auto INT NOT NULL AUTO_INCREMENT PRIMARY KEY, bh_wjauto INT NOT NULL DEFAULT 0,
  bh_chart VARCHAR(8) NOT NULL DEFAULT '', bh_chymd VARCHAR(8) NOT NULL DEFAULT '',
  bh_yuhyung VARCHAR(2) NOT NULL DEFAULT '', bh_saupkiho VARCHAR(20) NOT NULL DEFAULT '',
  bh_kwange VARCHAR(10) NOT NULL DEFAULT '', bh_piboname VARCHAR(50) NOT NULL DEFAULT '',
  bh_pibojumin VARCHAR(128) NOT NULL DEFAULT '', bh_jungno VARCHAR(20) NOT NULL DEFAULT '',
  bh_jongbl VARCHAR(10) NOT NULL DEFAULT '', bh_upchemyung VARCHAR(50) NOT NULL DEFAULT '',
  bh_sungkiho VARCHAR(10) NOT NULL DEFAULT '', bh_sagoymd VARCHAR(8) NOT NULL DEFAULT '',
  bh_okymd VARCHAR(8) NOT NULL DEFAULT '', bh_username VARCHAR(20) NOT NULL DEFAULT '',
  bh_acceptno VARCHAR(20) NOT NULL DEFAULT '', bh_vouchno VARCHAR(20) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS bhlog LIKE bh;
ALTER TABLE bhlog DROP PRIMARY KEY, MODIFY bh_auto INT NOT NULL DEFAULT 0,
  ADD bh_logauto INT NOT NULL AUTO_INCREMENT PRIMARY KEY FIRST,
  ADD bh_logtime VARCHAR(14) NOT NULL DEFAULT '' AFTER bh_logauto,
  ADD bh_chk INT NOT NULL DEFAULT 0, ADD bh_comname VARCHAR(50) NOT NULL DEFAULT '',
  ADD bh_enctype VARCHAR(10) NOT NULL DEFAULT '';

-- receptions (jd_check 0 waiting, 2 and 3 in progress, 4 cancelled)
CREATE TABLE IF NOT EXISTS jd (
  jd_ymd VARCHAR(8) NOT NULL DEFAULT '', jd_time VARCHAR(6) NOT NULL DEFAULT '',
  jd_chart VARCHAR(8) NOT NULL DEFAULT '', jd_jinchal VARCHAR(10) NOT NULL DEFAULT '',
  jd_saup VARCHAR(2) NOT NULL DEFAULT '', jd_check VARCHAR(1) NOT NULL DEFAULT '',
  jd_suname VARCHAR(50) NOT NULL DEFAULT '', jd_jumin VARCHAR(128) NOT NULL DEFAULT '',
  jd_sex VARCHAR(1) NOT NULL DEFAULT '', jd_nai VARCHAR(10) NOT NULL DEFAULT '',
  jd_boryu VARCHAR(1) NOT NULL DEFAULT '', jd_yuhyung VARCHAR(2) NOT NULL DEFAULT '',
  jd_chymd VARCHAR(8) NOT NULL DEFAULT '', jd_sayu VARCHAR(500) NOT NULL DEFAULT '',
  jd_username VARCHAR(20) NOT NULL DEFAULT '', jd_er VARCHAR(10) NOT NULL DEFAULT '',
  jd_chojae VARCHAR(10) NOT NULL DEFAULT '', jd_gongsang VARCHAR(10) NOT NULL DEFAULT '',
  jd_yewe VARCHAR(10) NOT NULL DEFAULT '', jd_qualify VARCHAR(1) NOT NULL DEFAULT '',
  jd_revisit VARCHAR(1) NOT NULL DEFAULT '', jd_etc1 VARCHAR(50) NOT NULL DEFAULT '',
  jd_etc2 VARCHAR(50) NOT NULL DEFAULT '', jd_etc3 VARCHAR(50) NOT NULL DEFAULT '',
  jd_etc4 VARCHAR(50) NOT NULL DEFAULT '', jd_etc6 VARCHAR(50) NOT NULL DEFAULT '',
  jd_etc9 VARCHAR(50) NOT NULL DEFAULT '', jd_etc10 VARCHAR(500) NOT NULL DEFAULT '',
  jd_etc12 VARCHAR(50) NOT NULL DEFAULT '', jd_etc17 VARCHAR(50) NOT NULL DEFAULT ''
);

-- bookings
CREATE TABLE IF NOT EXISTS yk (
  yk_auto INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  yk_gubun VARCHAR(2) NOT NULL DEFAULT '', yk_chart VARCHAR(8) NOT NULL DEFAULT '',
  yk_yuhyung VARCHAR(2) NOT NULL DEFAULT '', yk_ykymd VARCHAR(8) NOT NULL DEFAULT '',
  yk_yktime VARCHAR(6) NOT NULL DEFAULT '', yk_suname VARCHAR(50) NOT NULL DEFAULT '',
  yk_jumin VARCHAR(128) NOT NULL DEFAULT '', yk_dymd VARCHAR(8) NOT NULL DEFAULT '',
  yk_dtime VARCHAR(6) NOT NULL DEFAULT '', yk_jinchal VARCHAR(10) NOT NULL DEFAULT '',
  yk_ykname VARCHAR(50) NOT NULL DEFAULT '', yk_sayucode VARCHAR(10) NOT NULL DEFAULT '',
  yk_sayu VARCHAR(500) NOT NULL DEFAULT '', yk_check VARCHAR(1) NOT NULL DEFAULT '',
  yk_username VARCHAR(20) NOT NULL DEFAULT '', yk_sayugubun VARCHAR(10) NOT NULL DEFAULT '',
  yk_etc1 VARCHAR(50) NOT NULL DEFAULT '', yk_etc2 VARCHAR(50) NOT NULL DEFAULT '',
  yk_etc3 VARCHAR(50) NOT NULL DEFAULT '', yk_etc6 VARCHAR(50) NOT NULL DEFAULT '',
  yk_etc7 VARCHAR(50) NOT NULL DEFAULT '', yk_etc9 VARCHAR(50) NOT NULL DEFAULT '',
  yk_dc VARCHAR(1) NOT NULL DEFAULT '', yk_canceluser VARCHAR(20) NOT NULL DEFAULT '',
  yk_canceldate VARCHAR(14) NOT NULL DEFAULT '', yk_cancelcert VARCHAR(50) NOT NULL DEFAULT ''
);

-- admissions (it_gubun 2: discharged on it_teymd)
CREATE TABLE IF NOT EXISTS it (
  it_chart VARCHAR(8) NOT NULL DEFAULT '', it_ibymd VARCHAR(8) NOT NULL DEFAULT '',
  it_gubun VARCHAR(1) NOT NULL DEFAULT '', it_teymd VARCHAR(8) NOT NULL DEFAULT ''
);

-- rooms and their doctors, active from doctor_ymd until doctor_jungji (empty: still active)
CREATE TABLE IF NOT EXISTS doctor (
  doctor_code VARCHAR(10) NOT NULL DEFAULT '', doctor_kwamok VARCHAR(2) NOT NULL DEFAULT '',
  doctor_meonheo VARCHAR(20) NOT NULL DEFAULT '', doctor_myung VARCHAR(50) NOT NULL DEFAULT '',
  doctor_name VARCHAR(50) NOT NULL DEFAULT '', doctor_ymd VARCHAR(8) NOT NULL DEFAULT '',
  doctor_jungji VARCHAR(8) NOT NULL DEFAULT '', doctor_saup VARCHAR(2) NOT NULL DEFAULT '',
  doctor_etc3 VARCHAR(50) NOT NULL DEFAULT '', doctor_etc7 VARCHAR(50) NOT NULL DEFAULT ''
);

-- departments: "16" and the two-digit department code
CREATE TABLE IF NOT EXISTS kt (
  kt_code VARCHAR(4) NOT NULL DEFAULT '', kt_myung VARCHAR(50) NOT NULL DEFAULT ''
);

-- A small clinic to start with: two departments with a room and doctor each, and one patient
-- (resident number encrypted as the chart program's own SQL decrypts it) with an insurance row.
INSERT INTO kt VALUES ('1601', '내과'), ('1605', '정형외과');
INSERT INTO doctor (doctor_code, doctor_kwamok, doctor_meonheo, doctor_myung, doctor_name, doctor_ymd, doctor_saup)
  VALUES ('01', '01', '11111', '내과1', '김의사', '20200101', '01'), ('02', '05', '22222', '정형1', '이의사', '20200101', '01');
INSERT INTO wj (wj_chart, wj_suname, wj_jumin, wj_hptel, wj_sex, wj_birthday, wj_juso, wj_lymd)
  VALUES ('00000001', '홍길동', hex(aes_encrypt('9001011234567', 'YOUR_AES_KEY')), '010-1234-5678', 'M', '19900101', '서울',
          DATE_FORMAT(now(), '%Y%m%d'));
INSERT INTO bh (bh_wjauto, bh_chart, bh_chymd, bh_yuhyung) SELECT wj_auto, wj_chart, '20240101', '01' FROM wj;
