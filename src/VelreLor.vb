''' <summary>
''' Enumerations naming forms, field formats, validation rules, fill modes and field kinds.
''' PdfFormType repeats the ITPForms names with the same values 0 to 2, and adds NONE at -1 and
''' X4868 at 3.
''' </summary>
Public Enum ITPForms
    ES1040
    ES1041
    W4
End Enum

Public Enum PDFFormatField
    SSNFormat
    EIDFormat
    EINFormat
End Enum

Public Enum PDFValidateField
    SSN
    EID
    EIN
    MATCH
    DISTINCT
End Enum

Public Enum PDFFillFields
    Fill
    Empty
    Block
End Enum

Public Enum PDFFieldType
    CheckBox = 1
    TextBox = 2
    RadioButtion = 3
    DropDownList = 4
    ListBox = 5
    Unknown = 6
End Enum

Public Enum PdfFormType
    NONE = -1
    ES1040 = 0
    ES1041 = 1
    W4 = 2
    X4868 = 3
End Enum
