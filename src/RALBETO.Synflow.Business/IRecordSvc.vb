Public Interface IRecordSvc
    'WriteTraces method On trace logger
    Sub WriteTraces(ByVal id As Integer)

    'WriteTracesParallel method On trace logger
    Sub WriteTracesParallel(ByVal zoneIds As IEnumerable(Of Integer))

End Interface
