-- Stand-in for Oracle built-in functions that the WEBMONITOR SQL calls and MariaDB lacks even
-- with sql_mode=ORACLE. Loaded by stubs/mariadb.sh after src/WEBMONITOR.sql.
-- A stored function cannot take over a name MariaDB already has (TO_CHAR, DECODE, NVL,
-- SUBSTR...): those run natively.
DELIMITER //

-- Stands in for Oracle TRUNC(date): the day of the date, without its time. It returns the day
-- number (days since year 0), because MariaDB subtracts from a date as from a number
-- (20240301 - 1 = 20240300), while the SQL counts days back from it:
-- trunc(STATUS_DATE) >= trunc(SYSDATE) - 7.
CREATE FUNCTION TRUNC(p_date DATE) RETURN NUMBER DETERMINISTIC AS
BEGIN
  RETURN TO_DAYS(p_date);
END;
//

-- Stands in for Oracle TO_NUMBER(text): the number a text holds, NULL for NULL, and an error
-- (Oracle's "invalid number") for a text that is no number.
CREATE FUNCTION TO_NUMBER(p_text VARCHAR2) RETURN NUMBER DETERMINISTIC AS
BEGIN
  IF p_text IS NULL THEN
    RETURN NULL;
  END IF;
  IF TRIM(p_text) NOT REGEXP '^[+-]?([0-9]+[.]?[0-9]*|[.][0-9]+)([eE][+-]?[0-9]+)?$' THEN
    SIGNAL SQLSTATE '22018' SET MESSAGE_TEXT = 'invalid number';
  END IF;
  RETURN CAST(TRIM(p_text) AS DOUBLE);
END;
//

DELIMITER ;
