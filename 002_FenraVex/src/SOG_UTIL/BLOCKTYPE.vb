Namespace SOG_UTIL
'//    !! WARNING !!
'//    IF THIS FILE WILL BE UPDATED ALL LIBs MUST BE RECOMPILED
'//    BECAUSE THERE ARE SOME CONSTANT NOT DIRECTORLY CONNECTED WITH
'//    SO_TYPEDEFS FILE

Public Enum BLOCKTYPE
    ' Compound ID constructor for storage objects.
    ' Used when both ID and type are needed in a single constant.
    '
    ' The two bytes of the constant are crammed together to yield a "page number"
    ' of CAT (HI BYTE) and an "object ID" of EID (LO BYTE)
    '

    '*****************************************************************************
    '
    ' Shared block definitions
    '
    ' These block definitions are shared by all products.
    '
    '*****************************************************************************

    '
    ' Top-level blocks.  All blocks higher than CAT_FID (category 0) are
    '    are user-defined blocks.
    '
    CAT_FID = &H0000

    '========================================>>
    'Categiries definitions
    '========================================>>
    CAT_DOC = &H0100                 ' Document block
    CAT_OBJ = &H200                 ' Object block
    CAT_STE = &H300                 ' Object block
    CAT_FLD = &H400                 ' Object block
    CAT_USR = &H500                 ' Object block
    CAT_COM = &H600                 ' Common block
    CAT_SYS = &H700                 ' System block
    CAT_EXT = &H800                 ' Extended command (use length to specify)
    CAT_DEF = &H900                 ' Definition (deflabel)
    CAT_MED = &HA00                 ' Media (media rec)
    CAT_ANN = &HB00                 ' Media (media rec)
    CAT_STA = &HC00                 ' Stations
    CAT_SOF = &HD00                 ' Software Listing
    CAT_XXX = &H7E00                 ' Last reserved block for internal use

    '
    '*****************************************************************************
    '
    '   Field Type Definitions
    '
    '*****************************************************************************
    '
    FID_OBJCOUNT = (CAT_OBJ Or &H1)          ' Length (always zero) (BYTE)
    FID_OBJ_OBJ_ID = (CAT_OBJ Or &H2)          ' Object ID (LONG)
    FID_OBJ_FLD_ID = (CAT_OBJ Or &H3)          ' Folder ID (LONG = LARGEINT)
    FID_OBJ_DOC_ID = (CAT_OBJ Or &H4)          ' Document ID (LONG = LARGEINT)
    FID_OBJ_STE_ID = (CAT_OBJ Or &H5)          ' Station ID
    FID_OBJ_USR_LG = (CAT_OBJ Or &H6)          ' User Logon 
    FID_OBJ_LABEL = (CAT_OBJ Or &H7)          ' Object label (STRING, MAX 41)
    FID_OBJ_CREATEDATE = (CAT_OBJ Or &H8)          ' Creation Date (SODATE)
    FID_OBJ_CREATETIME = (CAT_OBJ Or &H9)          ' Creation TIME (SOTIME)
    FID_OBJ_DATA = (CAT_OBJ Or &HA)          ' Object data (BYTES, DF)
    FID_OBJ_TYPE = (CAT_OBJ Or &HB)          ' Object Type (BYTE)
    FID_OBJ_SESSION = (CAT_OBJ Or &HC)       ' Session ID
    FID_OBJFILENAME = (CAT_OBJ Or &HD)          ' Original file name (when saved with object)
    FID_OBJRELPATH = (CAT_OBJ Or &HE)          ' Original file name (relative path)
    FID_OBJCOLOR = (CAT_OBJ Or &HF)          ' Font Color for Document (if Text) 
    FID_OBJPENWIDTH = (CAT_OBJ Or &H10)         ' Font Pen Width for Document (if Text) 
    FID_OBJFONT = (CAT_OBJ Or &H11)         ' Font type (if TEXT)
    FID_OBJSELSTATUS = (CAT_OBJ Or &H12)         ' used for reverse interstation
    FID_OBJFILEDATA = (CAT_OBJ Or &H13)         ' Used for remote access
    FID_OBJLINKEDFILE = (CAT_OBJ Or &H14)       ' Original file name if linked
    FID_OBJ_USR_ID = (CAT_OBJ Or &H15)          ' USL_ID (aka Usr_id)
    FID_OBJ_USR_NM = (CAT_OBJ Or &H16)          ' USR_NAME (Ful Name)
    FID_OBJ_DATAGROUP = (CAT_OBJ Or &H17)          ' Datagroup ID
    FID_OBJ_STE_NM = (CAT_OBJ Or &H18)        ' station name
    '
    FID_STE_STE_ID = (CAT_STE Or &H1)        ' Station (UNICO CHIAVE) 
    FID_STE_STE_NM = (CAT_STE Or &H2)        ' Name
    FID_STE_GROUPNAME = (CAT_STE Or &H3)     ' GROUP NAME
    FID_STE_CHANGEDATE = (CAT_STE Or &H4)
    FID_STE_CHANGETIME = (CAT_STE Or &H5)
    FID_STE_CONTACT = (CAT_STE Or &H6)       ' Full Name of Specialist
    FID_STE_STREET1 = (CAT_STE Or &H7)
    FID_STE_STREET2 = (CAT_STE Or &H8)
    FID_STE_POBOX = (CAT_STE Or &H9)
    FID_STE_CITY = (CAT_STE Or &HA)
    FID_STE_COUNTY = (CAT_STE Or &HB)
    FID_STE_STATE = (CAT_STE Or &HC)
    FID_STE_ZIP = (CAT_STE Or &HD)
    FID_STE_COUNTRY = (CAT_STE Or &HE)
    FID_STE_COMMENTS = (CAT_STE Or &HF)      ' Comments
    FID_STE_VOICE_AREA = (CAT_STE Or &H10)    ' Voice area code
    FID_STE_VOICE_NUM = (CAT_STE Or &H11)     ' Voice phone number
    FID_STE_VOICE_EXT = (CAT_STE Or &H12)     ' Voice phone extension
    FID_STA_MODEM_AREA = (CAT_STE Or &H13)    ' Modem area code
    FID_STA_MODEM_NUM = (CAT_STE Or &H14)     ' Modem number
    FID_STA_MODEM_EXT = (CAT_STE Or &H15)     ' Modem Phone Extension
    FID_STE_FAX_AREA = (CAT_STE Or &H16)    ' Fax area code
    FID_STE_FAX_NUM = (CAT_STE Or &H17)     ' Fax number
    FID_STE_FAX_EXT = (CAT_STE Or &H18)     ' Fax Phone Extension
    FID_STE_CNTRY_CODE = (CAT_STE Or &H19) ' Contryt code int(, 0 no dial code
    FID_STE_EMAIL = (CAT_STE Or &H1A)       ' Email
    FID_STE_WEB = (CAT_STE Or &H1B)       ' Web
    FID_STEPRODUCTNAME = (CAT_STE Or &H1C)
    FID_STEPRODUCTVERSION = (CAT_STE Or &H1D)
    FID_STECOMPATPRODUCT = (CAT_STE Or &H1E)
    FID_STECOMPATVERSION = (CAT_STE Or &H1F)
    FID_STEDEMOVERSION = (CAT_STE Or &H20) ' Demo version
    FID_STE_DATAGROUP = (CAT_STE Or &H21)      ' Datagroup 
End Enum
End Namespace
