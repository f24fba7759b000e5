-- Tables and columns that the SQL in src/ names, in the state after every BfDBup step.
-- Dates and times are text ('yyyy/MM/dd', 'HH:mm:ss'). Where rows are copied by position
-- (insert ... select *, values without a column list) the columns are in that order.
-- SQL Server type names kept where no common form exists: ImageTable.C04 image (TEXTPTR/READTEXT)
-- and TBBCostAvg.A01 int identity(1,1), never inserted.

CREATE TABLE ImageTable (
    A01 varchar(255),
    A02 varchar(255),
    C04 image
);

CREATE TABLE TBA001 (
    C11 varchar(255),
    C15 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C24 varchar(255),
    C36 varchar(255),
    C116 varchar(255),
    C701 varchar(255),
    C703 varchar(255),
    C708 varchar(255),
    C714 varchar(255),
    C719 varchar(255),
    C720 varchar(255),
    C721 varchar(255),
    C722 varchar(255),
    C723 varchar(255),
    C724 varchar(255),
    C730 varchar(255),
    C745 varchar(255),
    C762 varchar(255)
);

CREATE TABLE TBA001M (
    C791 varchar(255),
    C820 varchar(255),
    C821 varchar(5),
    C822 varchar(5),
    C823 varchar(5),
    C824 varchar(5),
    C825 varchar(5),
    C826 varchar(5),
    C827 varchar(5),
    C828 varchar(5),
    C829 varchar(5),
    C830 varchar(5),
    C831 varchar(5),
    C832 varchar(5),
    C833 varchar(5),
    C834 varchar(5),
    C835 varchar(5),
    C836 varchar(1),
    C837 varchar(255),
    C838 varchar(255),
    C839 varchar(255),
    C840 varchar(255),
    C841 varchar(1),
    C842 varchar(1),
    C845 varchar(1),
    C850 varchar(255),
    C851 varchar(5),
    C852 varchar(5),
    C853 varchar(5),
    C854 varchar(5),
    C855 varchar(5),
    C856 varchar(5),
    C857 varchar(5),
    C858 varchar(5),
    C859 varchar(5),
    C860 varchar(5),
    C861 varchar(5),
    C862 varchar(255),
    C863 varchar(255),
    C864 varchar(5),
    C865 varchar(5),
    C866 varchar(5),
    C867 varchar(5),
    C868 varchar(5),
    C869 varchar(5),
    C870 varchar(5),
    C871 varchar(1),
    C883 varchar(255),
    C933 varchar(10),
    C934 varchar(10),
    C935 varchar(255),
    C945 varchar(255),
    C950 varchar(255),
    C957 varchar(255)
);

CREATE TABLE TBA001WH (
    A01 varchar(255),
    C28 varchar(255),
    C173 varchar(255)
);

CREATE TABLE TBA001WHM (
    A01 varchar(255),
    C255 varchar(255),
    C280 varchar(255),
    C282 varchar(255),
    C301 varchar(255),
    C302 varchar(255),
    C303 varchar(255),
    C304 varchar(255),
    C305 varchar(255),
    C306 varchar(255),
    C307 varchar(255),
    C308 varchar(255),
    C309 varchar(255),
    C310 varchar(255)
);

CREATE TABLE TBA006 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255)
);

CREATE TABLE TBA006Item (
    A01 varchar(255),
    A02 varchar(255),
    C01 decimal(18,4)
);

CREATE TABLE TBA007 (
    A01 varchar(255),
    C02 varchar(255)
);

CREATE TABLE TBA011 (
    A01 varchar(255),
    C01 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C09 varchar(255),
    C10 decimal(18,4),
    C17 varchar(255),
    C27 varchar(255),
    C30 varchar(255),
    C32 decimal(18,4),
    C34 decimal(18,4),
    C35 varchar(255),
    C36 decimal(18,4),
    C37 decimal(18,4),
    C38 varchar(255),
    C39 varchar(255),
    C43 varchar(255),
    C46 varchar(255),
    C48 varchar(255),
    C49 decimal(18,4),
    C50 decimal(18,4),
    C51 varchar(255),
    C56 varchar(255),
    C66 varchar(255)
);

CREATE TABLE TBA011GRIT (
    A01 varchar(255),
    C01 varchar(255),
    C02 decimal(18,4),
    C03 varchar(255),
    C04 decimal(18,4)
);

CREATE TABLE TBA011GRSA (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 decimal(18,4)
);

CREATE TABLE TBA011PrTyX (
    A01 varchar(255),
    C05 varchar(255)
);

CREATE TABLE TBA011SIZE (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBA013 (
    A01 varchar(255)
);

CREATE TABLE TBA015 (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBA021 (
    C06 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255)
);

CREATE TABLE TBA037 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(255),
    C24 varchar(255),
    C25 varchar(255),
    C26 varchar(255),
    C27 varchar(255),
    C28 varchar(255),
    C29 varchar(255),
    C30 varchar(255),
    C31 varchar(255),
    C32 varchar(255),
    C33 varchar(255),
    C34 varchar(255),
    C35 decimal(18,4),
    C36 varchar(255),
    C37 varchar(255),
    C38 varchar(255),
    C39 varchar(255),
    C40 varchar(255),
    C41 varchar(255),
    C42 varchar(255),
    C43 varchar(255),
    C44 varchar(255),
    C45 varchar(255),
    C46 varchar(255),
    C47 varchar(255),
    C48 varchar(255),
    C49 decimal(18,4),
    C50 varchar(255),
    C51 varchar(255),
    C52 varchar(255),
    C53 varchar(255),
    C54 varchar(255),
    C55 varchar(255),
    C56 varchar(255),
    C57 varchar(255),
    C58 varchar(255),
    C59 varchar(255),
    C60 varchar(255)
);

CREATE TABLE TBA104 (
    A01 varchar(255),
    A02 varchar(255),
    C02 varchar(255)
);

CREATE TABLE TBA105 (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBA106 (
    A01 varchar(255),
    C01 varchar(255),
    C10 varchar(255)
);

CREATE TABLE TBA110 (
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 decimal(18,4),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255)
);

CREATE TABLE TBA136 (
    C13 varchar(26),
    C14 varchar(8),
    C15 decimal(10,2)
);

CREATE TABLE TBA140 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255)
);

CREATE TABLE TBA151 (
    A01 varchar(255),
    C02 decimal(18,4),
    C03 varchar(255),
    C05 varchar(255),
    C09 varchar(255)
);

CREATE TABLE TBA153 (
    A01 varchar(255),
    A02 varchar(255),
    C02 decimal(18,4),
    C04 varchar(255)
);

CREATE TABLE TBA160 (
    A01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C14 varchar(255)
);

CREATE TABLE TBA161 (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBA162 (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBA163 (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBA164 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 decimal(18,4),
    C05 varchar(255)
);

CREATE TABLE TBA165 (
    A01 varchar(255),
    A02 varchar(255),
    C01 decimal(18,4),
    C02 varchar(255),
    C03 varchar(255),
    C04 decimal(18,4),
    C05 varchar(255),
    C06 decimal(18,4),
    C07 varchar(255),
    C08 decimal(18,4),
    C09 varchar(255),
    C10 decimal(18,4),
    C14 decimal(18,4),
    C17 varchar(255),
    C18 decimal(18,4),
    C19 decimal(18,4),
    C20 decimal(18,4)
);

CREATE TABLE TBA166 (
    A01 varchar(255),
    C04 varchar(255)
);

CREATE TABLE TBA176 (
    A01 varchar(255),
    C01 varchar(255)
);

CREATE TABLE TBB005 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 decimal(18,4),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 decimal(18,4)
);

CREATE TABLE TBB005GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    A04 varchar(255),
    A05 varchar(255),
    A06 varchar(255),
    A07 varchar(255),
    C01 decimal(18,4),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 decimal(18,4),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255)
);

CREATE TABLE TBB006 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C03 varchar(255),
    C09 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255)
);

CREATE TABLE TBB007 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 decimal(18,4),
    C06 decimal(18,4),
    C07 decimal(18,4)
);

CREATE TABLE TBB007GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB009 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(1000),
    C04 varchar(255),
    C05 varchar(255),
    C10 decimal(18,4),
    C11 decimal(18,4),
    C14 decimal(18,4),
    C15 decimal(18,4),
    C24 varchar(255),
    C25 decimal(18,4),
    C26 decimal(18,4),
    C30 decimal(18,4),
    C31 decimal(18,4),
    C32 decimal(18,4),
    C33 varchar(255),
    C35 decimal(18,4),
    C36 decimal(18,4),
    C37 varchar(255),
    C38 decimal(18,4),
    C43 varchar(255),
    C47 decimal(18,4),
    C48 decimal(18,4),
    C49 decimal(18,4),
    C50 varchar(255),
    C51 varchar(255),
    C56 varchar(255),
    C57 varchar(255),
    C58 varchar(255),
    C59 varchar(255),
    C61 decimal(18,4),
    C63 decimal(18,4)
);

CREATE TABLE TBB009AC (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C06 varchar(255)
);

CREATE TABLE TBB009AR (
    A01 varchar(255),
    A03 varchar(255),
    C01 decimal(18,4),
    C02 decimal(18,4)
);

CREATE TABLE TBB009CT (
    A01 varchar(255),
    C01 varchar(255),
    C02 decimal(18,4),
    C03 varchar(255),
    C08 varchar(255),
    C43 varchar(255)
);

CREATE TABLE TBB009L (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(1000),
    C04 varchar(255),
    C05 varchar(255),
    C10 decimal(18,4),
    C11 decimal(18,4),
    C12 decimal(18,4),
    C13 decimal(18,4),
    C14 decimal(18,4),
    C15 decimal(18,4),
    C23 varchar(255),
    C24 varchar(255),
    C25 decimal(18,4),
    C26 decimal(18,4),
    C27 varchar(255),
    C30 decimal(18,4),
    C31 decimal(18,4),
    C32 decimal(18,4),
    C33 varchar(255),
    C34 varchar(255),
    C35 decimal(18,4),
    C36 decimal(18,4),
    C37 varchar(255),
    C38 varchar(255),
    C39 varchar(255),
    C40 varchar(255),
    C41 varchar(255),
    C42 varchar(255),
    C43 varchar(255),
    C44 decimal(18,4),
    C45 varchar(255),
    C46 decimal(18,4),
    C47 varchar(255),
    C48 varchar(255),
    C49 varchar(255),
    C50 varchar(255),
    C51 varchar(255),
    C52 varchar(255),
    C53 varchar(255),
    C54 varchar(255),
    C55 varchar(255),
    C56 varchar(255),
    C57 varchar(255),
    C58 decimal(18,4),
    C59 varchar(255),
    C60 varchar(255),
    C61 decimal(18,4),
    C62 varchar(255),
    C63 varchar(255),
    C64 varchar(255),
    C65 varchar(255),
    C66 varchar(255),
    C67 varchar(255),
    C68 varchar(255),
    C69 varchar(255),
    C70 varchar(255),
    C71 decimal(18,4),
    C72 varchar(255),
    C73 varchar(255),
    C74 varchar(255),
    C75 varchar(255),
    C76 varchar(255),
    C77 decimal(18,4),
    C78 varchar(255),
    C79 decimal(18,4),
    C80 decimal(18,4),
    C81 varchar(255),
    C82 varchar(255),
    C83 varchar(255),
    C84 varchar(255),
    C85 decimal(18,4),
    C86 varchar(255),
    C87 varchar(255),
    C88 varchar(255),
    C89 varchar(255),
    C90 varchar(255),
    C91 varchar(255),
    C92 decimal(18,4),
    C93 decimal(18,4)
);

CREATE TABLE TBB009Q (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(1000),
    C04 varchar(255),
    C05 varchar(255),
    C10 decimal(18,4),
    C11 decimal(18,4),
    C12 decimal(18,4),
    C13 decimal(18,4),
    C14 decimal(18,4),
    C15 decimal(18,4),
    C23 varchar(255),
    C24 varchar(255),
    C25 decimal(18,4),
    C26 decimal(18,4),
    C27 varchar(255),
    C30 decimal(18,4),
    C31 decimal(18,4),
    C32 decimal(18,4),
    C33 varchar(255),
    C34 varchar(255),
    C35 decimal(18,4),
    C36 decimal(18,4),
    C37 varchar(255),
    C38 varchar(255),
    C39 varchar(255),
    C40 varchar(255),
    C41 varchar(255),
    C42 varchar(255),
    C43 varchar(255),
    C44 decimal(18,4),
    C45 varchar(255),
    C46 decimal(18,4),
    C47 varchar(255),
    C48 varchar(255),
    C49 varchar(255),
    C50 varchar(255),
    C51 varchar(255),
    C52 varchar(255),
    C53 varchar(255),
    C54 varchar(255),
    C55 varchar(255),
    C56 varchar(255),
    C57 varchar(255),
    C58 decimal(18,4),
    C59 varchar(255),
    C60 varchar(255),
    C61 decimal(18,4),
    C62 varchar(255),
    C63 varchar(255),
    C64 varchar(255),
    C65 varchar(255),
    C66 varchar(255),
    C67 varchar(255),
    C68 varchar(255),
    C69 varchar(255),
    C70 varchar(255),
    C71 decimal(18,4),
    C72 varchar(255),
    C73 varchar(255),
    C74 varchar(255),
    C75 varchar(255),
    C76 varchar(255),
    C77 decimal(18,4),
    C78 varchar(255),
    C79 decimal(18,4),
    C80 decimal(18,4),
    C81 varchar(255),
    C82 varchar(255),
    C83 varchar(255),
    C84 varchar(255),
    C85 decimal(18,4),
    C86 varchar(255),
    C87 varchar(255),
    C88 varchar(255),
    C89 varchar(255),
    C90 varchar(255),
    C91 varchar(255),
    C92 decimal(18,4),
    C93 decimal(18,4)
);

CREATE TABLE TBB009R (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C10 decimal(18,4),
    C11 decimal(18,4),
    C24 varchar(255),
    C25 decimal(18,4),
    C38 decimal(18,4),
    C43 varchar(255),
    C50 varchar(255),
    C56 varchar(255),
    C57 varchar(255),
    C58 varchar(255),
    C59 varchar(255)
);

CREATE TABLE TBB010 (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C03 decimal(18,4),
    C15 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C22 decimal(18,4),
    C25 decimal(16,2),
    C26 decimal(16,2),
    C27 decimal(16,2),
    C28 varchar(100)
);

CREATE TABLE TBB010D (
    C18 varchar(255),
    C25 decimal(16,2),
    C26 decimal(16,2),
    C27 decimal(16,2),
    C28 varchar(100)
);

CREATE TABLE TBB010L (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C03 decimal(18,4),
    C04 varchar(255),
    C05 varchar(255),
    C07 decimal(18,4),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 decimal(18,4),
    C22 decimal(18,4),
    C23 decimal(18,4),
    C24 varchar(255),
    C25 decimal(16,2),
    C26 decimal(16,2),
    C27 decimal(16,2),
    C28 varchar(100)
);

CREATE TABLE TBB010Q (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C03 decimal(18,4),
    C04 varchar(255),
    C05 varchar(255),
    C07 decimal(18,4),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 decimal(18,4),
    C22 decimal(18,4),
    C23 decimal(18,4),
    C24 varchar(255),
    C25 decimal(16,2),
    C26 decimal(16,2),
    C27 decimal(16,2),
    C28 varchar(100)
);

CREATE TABLE TBB010T (
    C18 varchar(255),
    C25 decimal(16,2),
    C26 decimal(16,2),
    C27 decimal(16,2),
    C28 varchar(100)
);

CREATE TABLE TBB011 (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C05 varchar(255),
    C08 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C27 decimal(18,4)
);

CREATE TABLE TBB011D (
    C11 varchar(255)
);

CREATE TABLE TBB011GR (
    C11 varchar(255)
);

CREATE TABLE TBB011GRD (
    C11 varchar(255)
);

CREATE TABLE TBB011GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB011L (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 varchar(255),
    C06 decimal(18,4),
    C07 varchar(255),
    C08 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 decimal(18,4),
    C15 decimal(18,4),
    C16 decimal(18,4),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(255),
    C24 decimal(18,4),
    C25 decimal(18,4),
    C26 decimal(18,4),
    C27 decimal(18,4),
    C28 decimal(18,4),
    C29 decimal(18,4)
);

CREATE TABLE TBB011LGR (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(255),
    C24 varchar(255),
    C25 varchar(255)
);

CREATE TABLE TBB011LGS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255)
);

CREATE TABLE TBB011Q (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 varchar(255),
    C06 decimal(18,4),
    C07 varchar(255),
    C08 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 decimal(18,4),
    C15 decimal(18,4),
    C16 decimal(18,4),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(255),
    C24 decimal(18,4),
    C25 decimal(18,4),
    C26 decimal(16,2),
    C27 decimal(16,2),
    C28 decimal(16,2),
    C29 decimal(16,2)
);

CREATE TABLE TBB011QGR (
    C11 varchar(255)
);

CREATE TABLE TBB011QGS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255)
);

CREATE TABLE TBB011R (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C05 varchar(255),
    C11 varchar(255)
);

CREATE TABLE TBB011RGR (
    C11 varchar(255)
);

CREATE TABLE TBB011RGS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB011TGR (
    C11 varchar(255)
);

CREATE TABLE TBB012 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 decimal(18,4),
    C18 decimal(18,4),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(255)
);

CREATE TABLE TBB013 (
    A01 varchar(255),
    A02 varchar(255),
    A03 int,
    C01 varchar(255),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255)
);

CREATE TABLE TBB014 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C11 varchar(255),
    C18 varchar(255),
    C26 varchar(255),
    C27 varchar(255),
    C28 varchar(255),
    C29 varchar(255),
    C31 varchar(255)
);

CREATE TABLE TBB015 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C04 decimal(18,4),
    C05 decimal(18,4),
    C07 decimal(18,4),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C12 decimal(18,4)
);

CREATE TABLE TBB015GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB016 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C10 varchar(255),
    C12 decimal(18,4),
    C13 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255)
);

CREATE TABLE TBB017 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C03 decimal(18,4)
);

CREATE TABLE TBB017GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB018 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C08 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255)
);

CREATE TABLE TBB019 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C02 varchar(255),
    C04 decimal(18,4),
    C08 varchar(255)
);

CREATE TABLE TBB019GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB020 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C08 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255)
);

CREATE TABLE TBB021 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C02 varchar(255),
    C04 decimal(18,4),
    C08 varchar(255)
);

CREATE TABLE TBB021GS (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4)
);

CREATE TABLE TBB022 (
    A01 varchar(255),
    A02 varchar(255),
    C06 varchar(255),
    C09 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255)
);

CREATE TABLE TBB023 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    C01 varchar(255),
    C03 decimal(18,4),
    C06 decimal(18,4)
);

CREATE TABLE TBB100 (
    A01 varchar(255),
    C01 varchar(255),
    C02 decimal(18,4),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(1000),
    C10 decimal(18,4),
    C11 decimal(18,4),
    C12 decimal(18,4),
    C13 decimal(18,4),
    C14 decimal(18,4),
    C15 decimal(18,4)
);

CREATE TABLE TBB101 (
    A01 varchar(255),
    A02 int,
    C01 varchar(255),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255)
);

CREATE TABLE TBB102 (
    A01 varchar(255),
    A02 varchar(255),
    C01 decimal(18,4),
    C02 varchar(255)
);

CREATE TABLE TBB102DEPT (
    A01 varchar(255),
    C01 decimal(18,4),
    C03 varchar(255),
    C04 varchar(255)
);

CREATE TABLE TBB102Un (
    A01 varchar(255),
    A02 varchar(255),
    C01 decimal(18,4),
    C02 varchar(255)
);

CREATE TABLE TBB103 (
    A01 varchar(255),
    A02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C08 decimal(18,4),
    C09 varchar(255)
);

CREATE TABLE TBB106 (
    A01 varchar(255),
    C01 varchar(255),
    C03 decimal(18,4),
    C04 varchar(255)
);

CREATE TABLE TBB107 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C13 varchar(255),
    C18 varchar(255),
    C43 varchar(255)
);

CREATE TABLE TBB108 (
    A01 varchar(255),
    A02 int,
    C01 varchar(255),
    C02 decimal(18,4),
    C03 varchar(255),
    C04 decimal(18,4)
);

CREATE TABLE TBB108GS (
    A01 varchar(255),
    A02 int,
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 decimal(18,4),
    C08 decimal(18,4),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255)
);

CREATE TABLE TBB144 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 decimal(18,4),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255)
);

CREATE TABLE TBB146 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 decimal(18,4),
    C05 decimal(18,4),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255)
);

CREATE TABLE TBB147 (
    A01 varchar(255),
    A02 varchar(255),
    A03 varchar(255),
    A04 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 decimal(18,4),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255)
);

CREATE TABLE TBB154 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(1000),
    C24 varchar(255),
    C25 varchar(255)
);

CREATE TABLE TBB155 (
    A01 varchar(255),
    A02 int,
    C01 varchar(255),
    C02 varchar(255),
    C03 decimal(18,4),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 varchar(255),
    C10 decimal(18,4),
    C11 varchar(255),
    C12 varchar(255)
);

CREATE TABLE TBB158 (
    A01 varchar(255)
);

CREATE TABLE TBB159 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 varchar(255),
    C09 decimal(18,4),
    C10 decimal(18,4),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 decimal(18,4),
    C24 decimal(18,4),
    C25 decimal(18,4)
);

CREATE TABLE TBB160 (
    A01 varchar(255),
    A02 varchar(255),
    C01 decimal(18,4),
    C02 decimal(18,4),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255)
);

CREATE TABLE TBB161 (
    A01 varchar(255),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255),
    C07 varchar(255),
    C08 decimal(18,4),
    C09 varchar(255),
    C10 decimal(18,4),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C20 varchar(255),
    C21 varchar(255),
    C22 varchar(255),
    C23 varchar(255),
    C24 varchar(255),
    C25 varchar(255),
    C26 varchar(255),
    C27 varchar(255),
    C28 varchar(255),
    C29 varchar(255),
    C30 decimal(18,4)
);

CREATE TABLE TBB163 (
    A01 varchar(255),
    A02 varchar(255),
    C16 varchar(255),
    C17 varchar(255),
    C18 varchar(255),
    C19 varchar(255),
    C32 varchar(255)
);

CREATE TABLE TBB164 (
    A01 varchar(255),
    A02 varchar(255),
    C01 varchar(255),
    C03 decimal(18,4)
);

CREATE TABLE TBB171 (
    A01 varchar(255),
    C09 decimal(18,4)
);

CREATE TABLE TBB187 (
    A01 varchar(255),
    C09 decimal(18,4)
);

CREATE TABLE TBB188 (
    A01 varchar(255),
    A02 varchar(255),
    C02 decimal(18,4)
);

CREATE TABLE TBBCostAvg (
    A01 int identity(1,1),
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 decimal(18,4),
    C06 decimal(18,4),
    C07 decimal(18,4),
    C08 decimal(18,4),
    C09 decimal(18,4),
    C10 varchar(255),
    C11 varchar(255),
    C12 varchar(255),
    C13 varchar(255),
    C14 varchar(255),
    C15 varchar(255),
    C16 varchar(255),
    C17 decimal(18,4)
);

CREATE TABLE TBC100 (
    A01 int,
    C01 varchar(255),
    C02 varchar(255),
    C03 varchar(255),
    C04 varchar(255),
    C05 varchar(255),
    C06 varchar(255)
);

CREATE TABLE TBINVO (
    C20 varchar(50),
    C21 varchar(1),
    C22 varchar(50),
    C23 varchar(50),
    C24 decimal(16,2),
    C25 int
);
