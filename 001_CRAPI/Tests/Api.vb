Imports BrinoVel.TelneLio
Imports CRAPI

Public Module Api
    ''' <summary>A new database (con) and the Auth the services decrypt it from, with CSKey set.</summary>
    Public Function NewAuth(ByRef con As String) As String
        TestEnv.SetCSKey(TestEnv.CSKey)
        con = TestEnv.NewDatabase()
        Return AllCRFunctions.EncryptString(con, TestEnv.CSKey)
    End Function

    Public Function CountRows(ByVal con As String, ByVal sql As String, ParamArray values() As Object) As Integer
        Return CInt(TestEnv.Exec(con, "select count(*) from " & sql, values))
    End Function
End Module

Public Class AuthTests
    <Fact>
    Public Sub WrongAuthOrMissingKey_GiveTheMethodsOwnTextOrItsException()
        Dim con As String = Nothing, auth = NewAuth(con)
        Dim wrong = AllCRFunctions.EncryptString(con, "AnotherKey-0123456789abc")
        ' Methods that call FindConString inside their Try return the exception as text.
        Assert.StartsWith("System.Security.Cryptography.CryptographicException", New CRApplicants().GetApplicantByApplnum(1, wrong))
        Assert.StartsWith("System.Security.Cryptography.CryptographicException", New CRRequisitions().GetAllRequisitions(wrong))
        ' The others have no text of their own for it: the exception goes to the host (HTTP 500).
        Assert.ThrowsAny(Of Exception)(Function() New CRCodes().AddCode("PY", "Python", CRCodes.CRTableCode.Skill, wrong))
        Try
            For Each key In {Nothing, "short-key"}
                ' No CSKey, or one not 24 characters long: no connection string at all.
                TestEnv.SetCSKey(key)
                Assert.Contains("ConnectionString", New CRApplicants().AddApplicantSkill("1", "PY", 1D, "", auth))
                Assert.Contains("ConnectionString", New CRRequisitions().AddRequisitionNote("R1", "GEN", "", "", "bob", "n", auth))
                Assert.Throws(Of InvalidOperationException)(Function() New CRRequisitions().GetRecruiters(auth))
            Next
        Finally
            TestEnv.SetCSKey(TestEnv.CSKey)
        End Try
        Assert.Equal("Skill record added successfully", New CRApplicants().AddApplicantSkill("1", "PY", 1D, "", auth))
    End Sub
End Class
