-- Stand-in for Oracle: the Oracle functions the project's SQL uses that MariaDB (sql_mode=ORACLE)
-- lacks. Loaded into database esfa by start.sh. SYSDATE, DUAL, NVL, SUBSTR, TRIM, || and
-- TO_CHAR(date, mask) are MariaDB's own.
SET sql_mode=ORACLE;
DELIMITER //

-- TO_DATE(text, mask) for the mask elements YYYY, MM, DD, HH24, MI, SS. As in Oracle, any
-- punctuation or space in the text stands for the mask's separators, a number may have fewer
-- digits, the text may end early, and what it leaves out is the current year, the current month,
-- day 1, 00:00:00.
CREATE OR REPLACE FUNCTION TO_DATE(txt VARCHAR2, fmt VARCHAR2) RETURN DATE
AS
  f VARCHAR2(100) := UPPER(fmt);
  i INT := 1;
  j INT := 1;
  el VARCHAR2(4);
  n VARCHAR2(4);
  y INT := YEAR(SYSDATE);
  mo INT := MONTH(SYSDATE);
  d INT := 1;
  h INT := 0;
  mi INT := 0;
  s INT := 0;
  r DATE;
BEGIN
  IF TRIM(txt) IS NULL OR fmt IS NULL THEN
    RETURN NULL;
  END IF;
  WHILE i <= LENGTH(f) AND j <= LENGTH(txt) LOOP
    el := CASE WHEN SUBSTR(f, i, 4) IN ('YYYY', 'HH24') THEN SUBSTR(f, i, 4)
               WHEN SUBSTR(f, i, 2) IN ('MM', 'DD', 'MI', 'SS') THEN SUBSTR(f, i, 2) END;
    IF el IS NULL THEN
      IF SUBSTR(f, i, 1) REGEXP '[A-Z0-9]' THEN
        SIGNAL SQLSTATE '22007' SET MESSAGE_TEXT = 'TO_DATE: date format not recognized';
      END IF;
      i := i + 1;
    ELSE
      WHILE j <= LENGTH(txt) AND SUBSTR(txt, j, 1) REGEXP '[^0-9A-Za-z]' LOOP
        j := j + 1;
      END LOOP;
      EXIT WHEN j > LENGTH(txt);
      n := REGEXP_SUBSTR(SUBSTR(txt, j, CASE el WHEN 'YYYY' THEN 4 ELSE 2 END), '^[0-9]+');
      IF NVL(LENGTH(n), 0) = 0 THEN
        SIGNAL SQLSTATE '22007' SET MESSAGE_TEXT = 'TO_DATE: non-numeric character found where numeric expected';
      END IF;
      CASE el
        WHEN 'YYYY' THEN y := n;
        WHEN 'MM' THEN mo := n;
        WHEN 'DD' THEN d := n;
        WHEN 'HH24' THEN h := n;
        WHEN 'MI' THEN mi := n;
        ELSE s := n;
      END CASE;
      j := j + LENGTH(n);
      i := i + LENGTH(el);
    END IF;
  END LOOP;
  IF LENGTH(TRIM(SUBSTR(txt, j))) > 0 THEN
    SIGNAL SQLSTATE '22007' SET MESSAGE_TEXT = 'TO_DATE: date format picture ends before converting entire input string';
  END IF;
  r := CAST(LPAD(y, 4, '0') || '-' || LPAD(mo, 2, '0') || '-' || LPAD(d, 2, '0') || ' ' ||
            LPAD(h, 2, '0') || ':' || LPAD(mi, 2, '0') || ':' || LPAD(s, 2, '0') AS DATETIME);
  IF r IS NULL OR y = 0 THEN
    SIGNAL SQLSTATE '22008' SET MESSAGE_TEXT = 'TO_DATE: not a valid date';
  END IF;
  RETURN r;
END;
//

DELIMITER ;
