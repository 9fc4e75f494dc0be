-- Demo data for the example host: two providers, two users, two patients (one without a home phone), a procedure code
-- whose default note has an upper and a lower part, an extraction code, and four procedures.
INSERT INTO provider (ProvNum,LName,FName) VALUES (1,'Gray','Dana'),(2,'Lee','Sam');
INSERT INTO userod (UserNum,UserName,Permissions) VALUES (1,'Admin','RxCreate'),(2,'Assistant','');
INSERT INTO patient (PatNum,LName,FName,ChartNumber,HmPhone,WirelessPhone) VALUES
  (1,'Smith','Ann','A-100','555-0101','555-0199'),(2,'Jones','Bob','B-200','','555-0288');
INSERT INTO procedurecode (CodeNum,ProcCode,Descript,DefaultNote,PaintType) VALUES
  (1,'D9230','Nitrous oxide','Upper: N2O 30%\n+-+\nLower: N2O 40%',0),(2,'D7140','Extraction','Tooth extracted.',1);
INSERT INTO procedurelog (ProcNum,PatNum,CodeNum,ToothNum,ProcStatus,Note) VALUES
  (1,1,1,'3',1,''),(2,1,1,'19',1,''),(3,1,2,'30',1,''),(4,2,2,'14',1,'');
