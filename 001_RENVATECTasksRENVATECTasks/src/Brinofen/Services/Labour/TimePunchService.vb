Namespace Global.Brinofen.Services.Labour
    ''' <summary>
    ''' Hands POS time punches to the insert query as given, without any checks of its own.
    ''' </summary>
    Public Class TimePunchService
        ''' <summary>Keeps a clerk's time punch from the POS (tbTimePunch).</summary>
        Public Shared Sub SaveFromPos(ByVal entityID As Long, ByVal clerkID As Integer, ByVal clerkName As String, ByVal attendanceType As String,
                                      ByVal polledDate As Date, ByVal posJobCode As String, ByVal posRoleID As Integer, ByVal payRate As Decimal)
            ' entityID is narrowed with CInt, which throws OverflowException for a value past
            ' Integer.MaxValue; polledDate is what gets stored as the punch time.
            ServicesDb.Query("qryRENVATECTimePunch_Insert", Nothing, "@EntityID", CInt(entityID), "@ClerkID", clerkID, "@ClerkName", clerkName,
                "@AttendanceType", attendanceType, "@PunchTime", polledDate, "@POSJobCode", posJobCode, "@POSRoleID", posRoleID, "@PayRate", payRate)
        End Sub
    End Class

    ''' <summary>
    ''' Hands POS tips to the insert query as given, without any checks of its own.
    ''' </summary>
    Public Class EmployeeTipService
        ''' <summary>Keeps a clerk's tip from the POS (tbEmployeeTip); the amount comes as the pay rate.</summary>
        Public Shared Sub SaveFromPos(ByVal entityID As Long, ByVal clerkID As Integer, ByVal clerkName As String, ByVal polledDate As Date,
                                      ByVal posJobCode As String, ByVal amount As Decimal)
            ' The same CInt narrowing of entityID applies here, and polledDate becomes the tip's
            ' date.
            ServicesDb.Query("qryRENVATECEmployeeTip_Insert", Nothing, "@EntityID", CInt(entityID), "@ClerkID", clerkID, "@ClerkName", clerkName,
                "@TipDate", polledDate, "@POSJobCode", posJobCode, "@Amount", amount)
        End Sub
    End Class
End Namespace
