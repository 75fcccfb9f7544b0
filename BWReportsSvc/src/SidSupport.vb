Imports System.Security.Principal

''' <summary>Turns binary Windows SIDs from the Stats table into account names.</summary>
Class SidSupport

    ''' <summary>DOMAIN\user; throws when the SID can't be translated.</summary>
    Public Shared Function BinarySidToAccountName(ByVal Sid As Byte()) As String
        Return New SecurityIdentifier(Sid, 0).Translate(GetType(NTAccount)).Value
    End Function

    ''' <summary>The SDDL form, e.g. S-1-5-21-...</summary>
    Public Shared Function BinarySidToStringSid(ByVal Sid As Byte()) As String
        Return New SecurityIdentifier(Sid, 0).Value
    End Function

End Class
