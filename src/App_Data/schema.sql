-- Tables and stored procedures of the service's database, in MariaDB SQL.
-- run.sh loads this file into the database btdb at every start: tables are kept, procedures replaced.

CREATE TABLE IF NOT EXISTS Sysparms (
    spm_num_Id INT NOT NULL PRIMARY KEY,
    spm_num_MaxReservedWeeks INT NULL
);
