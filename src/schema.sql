create table if not exists TNB_CONTRACT (CT_ID text, CT_SIGN_TYPE integer default 0);
create table if not exists TNB_USER (USER_EMAIL text, USER_MOBIL text);
create table if not exists TNB_SAFE_CODE (SC_ID text, SC_DOC_ID text, SC_MOBILE text, SC_EMAIL text, SC_CODE text,
  SC_FLAG integer, SC_CONTENT text, SC_FILE text, SC_HASH_01 text, SC_SIGN_NAME text, SC_MERGE integer);
create table if not exists TNB_MAIL_S (MS_ID text, MS_SENDER text, MS_TO text, MS_TO_NAME text, MS_CC text, MS_BCC text,
  MS_SEND_NAME text, MS_SUBJECT text, MS_CONTENT text, MS_CONTENT_HTML text, MS_ATT integer, MS_ATTS text,
  MS_USER text, MS_UNION_ID text, MS_DOC_ID text, MS_FLAG integer);
