DROP TRIGGER IF EXISTS dbo.trg_StaffPerson_Audit;
DROP TRIGGER IF EXISTS dbo.trg_Clinic_Audit
