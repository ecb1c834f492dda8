-- The SLA policy tables and the priorities and business hours that the New SLA Policy form lists.
CREATE TABLE crm_priority (
    cp_code int PRIMARY KEY,
    cp_name varchar(50) NOT NULL
);
CREATE TABLE crm_businesshrs (
    bh_slno int PRIMARY KEY,
    bhc_name varchar(100) NOT NULL
);
CREATE TABLE crm_slapolicy_mast (
    sla_code serial PRIMARY KEY,
    slc_policyname varchar(100) NOT NULL,
    slc_policydesc varchar(500),
    slc_status char(1),
    us_code varchar(20),
    sld_eddate timestamp
);
CREATE TABLE crm_slapolicy_dtl (
    sla_code int NOT NULL REFERENCES crm_slapolicy_mast,
    cp_code int NOT NULL REFERENCES crm_priority,
    spn_respwith numeric,
    spc_resptype varchar(3),
    spn_respwithinmins numeric,
    spn_resolvewith numeric,
    spc_resolvetype varchar(3),
    spn_resolvewithinmins numeric,
    bh_slno int REFERENCES crm_businesshrs,
    spc_escalationemail char(1),
    us_code varchar(20),
    spd_eddate timestamp
);
INSERT INTO crm_priority VALUES (1, 'Low'), (2, 'Medium'), (3, 'High'), (4, 'Urgent');
INSERT INTO crm_businesshrs VALUES (1, '24 x 7'), (2, 'Mon-Fri 09:00-18:00');
