-- Clinic services database: one table per business object, columns named as the code names
-- the members, plus the session, error-log and diffgram tables.

CREATE TABLE LocalAgency (ID uniqueidentifier PRIMARY KEY, FFLocalAgencyId int, LocalAgencyNm nvarchar(100));
CREATE TABLE Clinic (ID uniqueidentifier PRIMARY KEY, LA_ID uniqueidentifier, FFClinicId int, ClinicNm nvarchar(100), FINumbersIssued int NOT NULL DEFAULT 0);
CREATE TABLE BFPC (ID uniqueidentifier PRIMARY KEY, FirstName nvarchar(50), LastName nvarchar(50));

CREATE TABLE BenefitFamily (ID uniqueidentifier PRIMARY KEY, FFFamilyId int, Cln_ID uniqueidentifier, EconomicUnitNr bigint,
    MailingZip nvarchar(10), HomePhoneAreaCd nvarchar(3), HomePhoneNr nvarchar(8), BFPC_ID uniqueidentifier, BFPCAssignDt datetime,
    BFPCAssignStfpID uniqueidentifier, ModifyDt datetime, ModifyStfpID uniqueidentifier);
CREATE TABLE FamilyMember (ID uniqueidentifier PRIMARY KEY, BFam_ID uniqueidentifier, FFMemberId int, OldMemberId nvarchar(20),
    FirstName nvarchar(50), LastName nvarchar(50), BirthDt datetime, Sex nvarchar(1), ModifyDt datetime);
CREATE TABLE MemberAlias (ID uniqueidentifier PRIMARY KEY, FMem_ID uniqueidentifier, FirstName nvarchar(50), LastName nvarchar(50));
CREATE TABLE Participant (ID uniqueidentifier PRIMARY KEY, FMem_ID uniqueidentifier, CategoryCd nvarchar(2), WICStatusCd nvarchar(2),
    FMEligibleIn bit, ModifyDt datetime);
CREATE UNIQUE INDEX idx_Participant_FMem_ID ON Participant (FMem_ID);
CREATE TABLE ParticipantRX (ID uniqueidentifier PRIMARY KEY, Part_ID uniqueidentifier, SRx_ID uniqueidentifier, SRx1_ID uniqueidentifier,
    SRX2_ID uniqueidentifier, EffectiveBegDt datetime, ModifyDt datetime, ModifyStfpID uniqueidentifier, EditableIn bit, DuplicateIn bit);
CREATE TABLE MedicalDocumentation (ID uniqueidentifier PRIMARY KEY, PRX_ID uniqueidentifier, DocumentDt datetime, DescriptionTx nvarchar(200));
CREATE TABLE ParticipantRxProdContainer (ID uniqueidentifier PRIMARY KEY, PRX_ID uniqueidentifier, PCon_ID uniqueidentifier,
    MedDoc_ID uniqueidentifier, ItemQt int);
CREATE TABLE FI (ID uniqueidentifier PRIMARY KEY, Part_ID uniqueidentifier, PRX_ID uniqueidentifier, SFI_ID uniqueidentifier,
    Cln_ID uniqueidentifier, FI_Nr nvarchar(20), OriginalFINr nvarchar(20), FirstUseDt datetime, LastUseDt datetime, FISeqNr tinyint,
    VoidReasonCd nvarchar(2), InsertStfpID uniqueidentifier, CreateDt datetime);
CREATE TABLE ParticipantEBTIssuance (ID uniqueidentifier PRIMARY KEY, Part_ID uniqueidentifier, PRx_ID uniqueidentifier,
    SFI_ID uniqueidentifier, IssuanceDt datetime);
CREATE TABLE FMGS (ID uniqueidentifier PRIMARY KEY, FmgsYear nvarchar(4));
CREATE TABLE FMCheckBook (ID uniqueidentifier PRIMARY KEY, Part_ID uniqueidentifier, FMGS_ID uniqueidentifier, FirstCheckNr int,
    LastCheckNr int, IssueDt datetime);
CREATE TABLE IncomeFamily (ID uniqueidentifier PRIMARY KEY, BFam_ID uniqueidentifier);
CREATE TABLE EBTCard (ID uniqueidentifier PRIMARY KEY, IncF_ID uniqueidentifier, CardNr bigint, StatusCd nvarchar(2), IssueDt datetime);
CREATE TABLE CertificationSnapshot (ID uniqueidentifier PRIMARY KEY, FMem_ID uniqueidentifier, CertStartDt datetime, CertEndDt datetime,
    SnapshotTx nvarchar(4000), LockedIn bit);

CREATE TABLE StateFI (ID uniqueidentifier PRIMARY KEY, InsertStfpID uniqueidentifier, InsertDt datetime);
CREATE TABLE SFIContents (ID uniqueidentifier PRIMARY KEY, SFI_ID uniqueidentifier, PCon_ID uniqueidentifier, ItemQt int);
CREATE TABLE StateRx (ID uniqueidentifier PRIMARY KEY, InsertStfpID uniqueidentifier, InsertDt datetime);
CREATE TABLE SRxContents (ID uniqueidentifier PRIMARY KEY, SRx_ID uniqueidentifier, SFI_ID uniqueidentifier, FISeqNr tinyint,
    InsertStfpID uniqueidentifier, InsertDt datetime);

CREATE TABLE FamilyRoster (ID uniqueidentifier PRIMARY KEY, Cln_ID uniqueidentifier, BFam_ID uniqueidentifier);
CREATE TABLE MemberRoster (ID uniqueidentifier PRIMARY KEY, Cln_ID uniqueidentifier, FMem_ID uniqueidentifier);
CREATE TABLE StatewideList (ID uniqueidentifier PRIMARY KEY, FFMemberId int, FFLocalAgencyId int, FFClinicId int, CategoryCd nvarchar(2),
    CertStartDt datetime, CertEndDt datetime);
CREATE TABLE BenefitsAvailable (ID uniqueidentifier PRIMARY KEY, LA_ID uniqueidentifier, Cln_ID uniqueidentifier, StfpID uniqueidentifier,
    EconomicUnitNr nvarchar(20), BenefitMonthDt datetime, FoodDescTx nvarchar(200), ItemQt int);
CREATE TABLE ScannedDocument (ID uniqueidentifier PRIMARY KEY, BFam_ID uniqueidentifier, DocumentNm nvarchar(200), DocumentTypeCd nvarchar(10),
    DocumentImage varbinary, ScanDt datetime);
CREATE TABLE WaitingList (ID uniqueidentifier PRIMARY KEY, Part_ID uniqueidentifier, Cln_ID uniqueidentifier, CategoryCd nvarchar(2),
    PriorityNr int, EffectiveDt datetime, ActionCd nvarchar(10), UpdateStfpID uniqueidentifier, UpdateDt datetime);
CREATE TABLE Appointment (ID uniqueidentifier PRIMARY KEY, BFam_ID uniqueidentifier, AppointmentDt datetime, SeenIn bit,
    UpdateStfpID uniqueidentifier, UpdateDt datetime);
CREATE TABLE FamilyInvestigator (ID uniqueidentifier PRIMARY KEY, BFam_ID uniqueidentifier, InvestigatorTypeCd nvarchar(10),
    InvestigatorNm nvarchar(100), AssignDt datetime);

CREATE TABLE ActiveSession (ID uniqueidentifier PRIMARY KEY, StfpID uniqueidentifier, InsertDt datetime);
CREATE TABLE ErrorLog (ID uniqueidentifier PRIMARY KEY, ErrorId int NOT NULL, SessionID uniqueidentifier, Source nvarchar(200),
    Message nvarchar(4000), Detail nvarchar(4000), Entity varbinary, Disconnected bit, InsertDt datetime);
CREATE TABLE LaptopDiffgram (ID uniqueidentifier PRIMARY KEY, DatasetNm nvarchar(100), DatasetVersion nvarchar(20),
    Diffgram varbinary, InsertDt datetime, UpdateDt datetime);
