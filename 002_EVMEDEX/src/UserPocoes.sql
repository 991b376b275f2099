-- The portal's logins (UserPoco), as DL reads and writes them.
CREATE TABLE IF NOT EXISTS UserPocoes (
    Id serial PRIMARY KEY,
    LoginName text,
    pw text,
    LastLoginTimeStamp timestamp,
    IsWOLPortalAdmin boolean NOT NULL
);
