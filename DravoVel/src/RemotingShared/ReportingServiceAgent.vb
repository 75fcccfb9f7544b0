Imports DravoVel
Namespace Global.RemotingShared
Partial Class ReportingServiceAgent
    Inherits MarshalByRefObject

End Class
End Namespace
