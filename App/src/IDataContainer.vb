' Declares one contract: implementers discard their loaded data on ClearData.
Namespace Norrilia.WinForms
    Friend Interface IDataContainer
        Sub ClearData()
    End Interface

End Namespace
