-- Example equipment list of app space "Anlagen" (a batch of its own, as CREATE VIEW needs): ucRGList lists each
-- TORTERIO_DOX.BGHRootHIDs_<app space> view as a list type; a column "name;caption" is shown with that caption.
CREATE VIEW TORTERIO_DOX.BGHRootHIDs_Anlagen AS SELECT HID AS [HID;Anlage], NAME AS [NAME;Bezeichnung]
  FROM TORTERIO_DOX.PIDX WHERE HID LIKE 'A1-%'
