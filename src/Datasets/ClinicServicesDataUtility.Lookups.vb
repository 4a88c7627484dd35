Imports TALMEBEX.Services.Base

Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    Partial Public Class ClinicServicesDataUtility

        ''' <summary>
        ''' The clinic of the family with that economic unit number, Nothing when none.
        ''' </summary>
        Public Function GetClinicIdByEconmicUnitNumber(ByVal economicUnitNumber As Long) As Guid?
            ' Scalar yields the first column of the query's result, and ConvertValue turns it into
            ' a nullable Guid, which the CType then unwraps to Guid?.
            Return CType(DataAccess.ConvertValue(DataAccess.Scalar("SELECT Cln_ID FROM BenefitFamily WHERE EconomicUnitNr = @EconomicUnitNr", "@EconomicUnitNr", economicUnitNumber), GetType(Guid?)), Guid?)
        End Function

        ''' <summary>
        ''' Writes the FI's participant and use dates; DateTime.MinValue stores no date.
        ''' </summary>
        Public Sub ManualFIUpdate(ByVal FIId As Guid, ByVal partId As Guid, ByVal firstUseDt As DateTime, ByVal lastUseDt As DateTime)
            ' CObj gives both branches of If the type Object; without it If would infer DateTime,
            ' and Nothing would turn back into DateTime.MinValue instead of passing no date.
            DataAccess.Execute("UPDATE FI SET Part_ID = @Part_ID, FirstUseDt = @FirstUseDt, LastUseDt = @LastUseDt WHERE ID = @ID",
                "@Part_ID", partId, "@FirstUseDt", If(firstUseDt = DateTime.MinValue, Nothing, CObj(firstUseDt)), "@LastUseDt", If(lastUseDt = DateTime.MinValue, Nothing, CObj(lastUseDt)), "@ID", FIId)
        End Sub

        ''' <summary>
        ''' Updates every WaitingList row of the participant, and adds none when the participant has
        ''' no row there.
        ''' </summary>
        Public Sub WaitingListUpdate(ByVal partId As Guid, ByVal action As String, ByVal stfpId As Guid)
            ' UpdateDt takes the local clock at the moment of the call.
            DataAccess.Execute("UPDATE WaitingList SET ActionCd = @ActionCd, UpdateStfpID = @UpdateStfpID, UpdateDt = @UpdateDt WHERE Part_ID = @Part_ID",
                "@ActionCd", action, "@UpdateStfpID", stfpId, "@UpdateDt", DateTime.Now, "@Part_ID", partId)
        End Sub

        ''' <summary>
        ''' Sets the family's counsellor and stamps the assignment time, which FindBFPC's
        ''' recently-assigned filter compares against today minus 30 days.
        ''' </summary>
        Public Sub BFPCAssignment(ByVal BFamId As Guid, ByVal BFPCId As Guid, ByVal stfpId As Guid)
            DataAccess.Execute("UPDATE BenefitFamily SET BFPC_ID = @BFPC_ID, BFPCAssignDt = @BFPCAssignDt, BFPCAssignStfpID = @BFPCAssignStfpID WHERE ID = @ID",
                "@BFPC_ID", BFPCId, "@BFPCAssignDt", DateTime.Now, "@BFPCAssignStfpID", stfpId, "@ID", BFamId)
        End Sub

        ''' <summary>
        ''' Marks the family's appointments dated today as seen.
        ''' </summary>
        Public Sub UpdateAppointmentForTodayToSeen(ByVal benefitFamilyId As Guid, ByVal stfpId As Guid?)
            ' The half-open range from today's midnight up to tomorrow's catches appointments at
            ' any time of day; for example, today at 23:59 matches, and tomorrow at 00:00 does
            ' not.
            DataAccess.Execute("UPDATE Appointment SET SeenIn = @SeenIn, UpdateStfpID = @UpdateStfpID, UpdateDt = @UpdateDt " &
                "WHERE BFam_ID = @BFam_ID AND AppointmentDt >= @Today AND AppointmentDt < @Tomorrow",
                "@SeenIn", True, "@UpdateStfpID", stfpId, "@UpdateDt", DateTime.Now, "@BFam_ID", benefitFamilyId,
                "@Today", DateTime.Today, "@Tomorrow", DateTime.Today.AddDays(1))
        End Sub

    End Class

End Namespace
