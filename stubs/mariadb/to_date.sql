-- Stand-in for Oracle's to_date, which MariaDB lacks (ID_DateToInsUpdFormat's ORACLE form calls
-- it): the Oracle mask is turned into STR_TO_DATE's. As in Oracle, '/' and '-' in the text and
-- the mask match each other.
CREATE FUNCTION to_date(vsText VARCHAR(64), vsMask VARCHAR(64)) RETURNS DATETIME DETERMINISTIC
    RETURN STR_TO_DATE(REPLACE(vsText, '/', '-'),
        REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(UPPER(vsMask),
            '/', '-'), 'YYYY', '%Y'), 'MM', '%m'), 'DD', '%d'), 'HH24', '%H'), 'HH', '%h'),
            'MI', '%i'), 'SS', '%s'), 'AM', '%p'), 'PM', '%p'));
