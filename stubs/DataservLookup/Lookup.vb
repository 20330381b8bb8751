' Stand-in for the maker's DataservLookup library (not available): the privilege names the console checks.
Namespace Global.DataservLookup

    Public NotInheritable Class Lookup
        Private Sub New()
        End Sub

        Public NotInheritable Class LookupPrivilege
            Private Sub New()
            End Sub

            ''' <summary>Privileges a designer window can require.</summary>
            Public Enum UserPrivileges
                ViewOptions = 0
            End Enum
        End Class
    End Class

End Namespace
