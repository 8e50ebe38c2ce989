''' <summary>
''' Contract for objects that can discard their loaded data on request.
''' </summary>
Friend Interface IDataContainer

    Sub ClearData()

End Interface
