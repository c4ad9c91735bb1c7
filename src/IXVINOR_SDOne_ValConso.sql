CREATE FUNCTION "IXVINOR_SDOne_ValConso"(pitemcode VARCHAR(50), pmethode INTEGER, pprixbase NUMERIC)
RETURNS NUMERIC LANGUAGE plpgsql AS $$
BEGIN
  -- Unit value of an item consumed on a case, by the method of the settings:
  -- -3 the base price of the document, -2 the last evaluated price, -1 the last purchase price, otherwise the price in that price list.
  IF pmethode = -3 THEN RETURN pprixbase; END IF;
  IF pmethode = -2 THEN RETURN (SELECT i.lstevlpric FROM oitm i WHERE i.itemcode = pitemcode); END IF;
  IF pmethode = -1 THEN RETURN (SELECT i.lastpurprc FROM oitm i WHERE i.itemcode = pitemcode); END IF;
  RETURN (SELECT p.price FROM itm1 p WHERE p.itemcode = pitemcode AND p.pricelist = pmethode);
END $$
