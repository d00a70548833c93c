Namespace GlobalsUtil
    ''' <summary>The first argument of GetDocType: 0 would list only the types shown on search.</summary>
    Public Enum POSDocType
        ReprintReceipt = 1
    End Enum

    ''' <summary>DocumentType.ComputerID of the online documents, and document type IDs.</summary>
    Public Enum POSDocumentType
        AllDocOnline = 0
        Sale_INV = 37
    End Enum

    ''' <summary>PayType.TypeID values that the reports test.</summary>
    Public Enum PayType
        Foc = 9
    End Enum
End Namespace
