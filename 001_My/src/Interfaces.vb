''' <summary>
''' Declares an internal flush contract; the interfaces below describe record sources and resettable
''' records.
''' </summary>
Friend Interface IFlushable

    Sub Flush()

End Interface

Friend Interface IRecordSource

    Function GetRecord() As IRecord

End Interface

Friend Interface IRecord

    Function IsValid() As Boolean
    Function GetValue() As Object

    Sub Reset()

End Interface
