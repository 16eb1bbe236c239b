' Holds a pair of strings in two fields, which any code in the same assembly can read or reassign.
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports BrateRa
Imports NormeTra.UaBase
Imports NormeTra.UaClient

Class ABHashed
    Friend A As String
    Friend B As String
    ''' <summary>
    ''' Stores both arguments as given, with no checks, so Nothing or empty strings are kept
    ''' unchanged.
    ''' </summary>
    Friend Sub New(NewA As String, NewB As String)
        A = NewA
        B = NewB
    End Sub
End Class
