' Stand-in for the suite's Crystal (external file) service. On the UDP port of ExtAppConfig/ExtAppHostPort it answers any
' datagram (clsExtAppFile's are 3DES-encrypted, the fetch page's wake is plain "WAKE") with "TRUE", then turns each
' unprocessed tblCRJobQueue row (its ReportURL fetched over HTTP within the requesting session) into a PDF in the
' PrintConfig/TmpDir folder, setting OutputFile and ProcessedDate.
Module CrystalService
    Public Sub Start()
        Listen(Setting("ExtAppConfig", "ExtAppHostPort", "10239"), Function(m) "TRUE", Function(m) True, AddressOf RunQueue)
    End Sub

    Private Sub RunQueue()
        For Each r As DataRow In Rows("SELECT CRJobID, ReportURL, SessionID FROM tblCRJobQueue WHERE ProcessedDate IS NULL").Rows
            Done("tblCRJobQueue", "CRJobID", r(0), WritePdf("CR" & r(0), Fetch(r("ReportURL") & "", "ASP.NET_SessionId=" & r("SessionID")), False))
        Next
    End Sub
End Module
