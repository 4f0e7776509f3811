''' <summary>
''' Looks up, clears and bulk-inserts rows of the local AntennaMaster table, which holds per-antenna
''' settings for three readers with four antennas each, and also defines two nested data holders for
''' cycle-count locations and counting totals. Each data method creates its own SqlConnection from
''' Globals.GetCabineTrackLocalSqlConnectionString inside a Using block, opens it through
''' OpenConnection, and reports its outcome as a Boolean while logging any exception. Insert only
''' adds rows, so a caller that calls DeleteAll first and Insert second replaces the whole table.
''' CheckSQLConnection reuses OpenConnection to test an arbitrary connection string.
''' </summary>
Public Class DBManagerLocal
    Inherits RenleTro.Data.SqlConnectionManager

    ''' <summary>
    ''' Fills AntMstr from the AntennaMaster row whose Aisle column equals the given value and
    ''' returns True once every antenna field has been copied; a failed open, a query error or a
    ''' missing row all return False.
    ''' </summary>
    Public Shared Function _AntennaMaster_GetByAisle(ByVal Aisle As String, ByRef AntMstr As RenleTro.CabineTrack.Zenvilix.Core.AntennaMaster,
        ByRef ErrorMsg As String) As Boolean

        Dim bRetVal As Boolean = False

        ' The Using disposes the connection on every path, including the exception path that ends
        ' in the catch below, so nothing here needs to close it explicitly.
        Using SqlConn As New SqlClient.SqlConnection(Globals.GetCabineTrackLocalSqlConnectionString)

            '
            '  The simplest case....
            '
            Try
                ' When OpenConnection returns False it has already logged the reason, and the
                ' method falls through with bRetVal still False.
                If OpenConnection(SqlConn) Then

                    ' The copy below reads only the ReaderNAntM columns: 3 readers × 4 antennas ×
                    ' (Enabled, Pwr, Sens) = 36 values. Keep this column list in step with the
                    ' column names used in the RetDR(...) lookups.
                    Using sqlCmd As New SqlClient.SqlCommand("SELECT [Aisle] ,[AntennaConfig] ,[AisleACLastUpdate] " & _
                                    ",[UseSensors] " & _
                                    ",[Reader1Ant1Enabled]  " & _
                                     ",[Reader1Ant1Pwr] " & _
                                     ",[Reader1Ant1Sens]       " & _
                                     ",[Reader1Ant2Enabled] " & _
                                     ",[Reader1Ant2Pwr] " & _
                                     ",[Reader1Ant2Sens] " & _
                                     ",[Reader1Ant3Enabled] " & _
                                     ",[Reader1Ant3Pwr] " & _
                                     ",[Reader1Ant3Sens]       " & _
                                     ",[Reader1Ant4Enabled] " & _
                                     ",[Reader1Ant4Pwr] " & _
                                     ",[Reader1Ant4Sens] " & _
                                     ",[Reader2Ant1Enabled] " & _
                                     ",[Reader2Ant1Pwr] " & _
                                     ",[Reader2Ant1Sens]       " & _
                                     ",[Reader2Ant2Enabled] " & _
                                     ",[Reader2Ant2Pwr] " & _
                                     ",[Reader2Ant2Sens] " & _
                                     ",[Reader2Ant3Enabled] " & _
                                     ",[Reader2Ant3Pwr] " & _
                                     ",[Reader2Ant3Sens]       " & _
                                     ",[Reader2Ant4Enabled] " & _
                                     ",[Reader2Ant4Pwr] " & _
                                     ",[Reader2Ant4Sens] " & _
                                     ",[Reader3Ant1Enabled] " & _
                                     ",[Reader3Ant1Pwr] " & _
                                     ",[Reader3Ant1Sens]       " & _
                                     ",[Reader3Ant2Enabled] " & _
                                     ",[Reader3Ant2Pwr] " & _
                                     ",[Reader3Ant2Sens] " & _
                                     ",[Reader3Ant3Enabled] " & _
                                     ",[Reader3Ant3Pwr] " & _
                                     ",[Reader3Ant3Sens]       " & _
                                     ",[Reader3Ant4Enabled] " & _
                                     ",[Reader3Ant4Pwr] " & _
                                     ",[Reader3Ant4Sens]   " & _
                                "FROM [dbo].[AntennaMaster]  " & _
                                " WHERE Aisle = @Aisle", SqlConn)


                        sqlCmd.Parameters.Clear()
                        ' The aisle is passed as a parameter rather than concatenated into the SQL
                        ' text, so its content cannot change the statement.
                        sqlCmd.Parameters.AddWithValue("@Aisle", Aisle)
                        Using RetDR As SqlClient.SqlDataReader = sqlCmd.ExecuteReader
#Region "Single..."

                            ' The result of Read is not checked. When no row matches, the first
                            ' RetDR(...) access throws InvalidOperationException, which is caught
                            ' below, so the method returns False. When several rows match, only
                            ' the first one read is used.
                            RetDR.Read()
                            ' The values go into a new local object and are handed to AntMstr only
                            ' at the end, so an exception partway through leaves the caller's
                            ' AntMstr as it was.
                            Dim AM As New RenleTro.CabineTrack.Zenvilix.Core.AntennaMaster
                            ' Every antenna is read with the same second arguments: False for
                            ' Enabled, 10 for Pwr and -80 for Sens. When one of them is changed,
                            ' the other eleven antennas need the same change to stay consistent.
                            AM.Reader1Ant1Enabled = GetBooleanValue(RetDR("Reader1Ant1Enabled"), False)
                            AM.Reader1Ant1Pwr = GetDoubleValue(RetDR("Reader1Ant1Pwr"), 10)
                            AM.Reader1Ant1Sens = GetIntegerValue(RetDR("Reader1Ant1Sens"), -80)
                            AM.Reader1Ant2Enabled = GetBooleanValue(RetDR("Reader1Ant2Enabled"), False)
                            AM.Reader1Ant2Pwr = GetDoubleValue(RetDR("Reader1Ant2Pwr"), 10)
                            AM.Reader1Ant2Sens = GetIntegerValue(RetDR("Reader1Ant2Sens"), -80)
                            AM.Reader1Ant3Enabled = GetBooleanValue(RetDR("Reader1Ant3Enabled"), False)
                            AM.Reader1Ant3Pwr = GetDoubleValue(RetDR("Reader1Ant3Pwr"), 10)
                            AM.Reader1Ant3Sens = GetIntegerValue(RetDR("Reader1Ant3Sens"), -80)
                            AM.Reader1Ant4Enabled = GetBooleanValue(RetDR("Reader1Ant4Enabled"), False)
                            AM.Reader1Ant4Pwr = GetDoubleValue(RetDR("Reader1Ant4Pwr"), 10)
                            AM.Reader1Ant4Sens = GetIntegerValue(RetDR("Reader1Ant4Sens"), -80)

                            AM.Reader2Ant1Enabled = GetBooleanValue(RetDR("Reader2Ant1Enabled"), False)
                            AM.Reader2Ant1Pwr = GetDoubleValue(RetDR("Reader2Ant1Pwr"), 10)
                            AM.Reader2Ant1Sens = GetIntegerValue(RetDR("Reader2Ant1Sens"), -80)
                            AM.Reader2Ant2Enabled = GetBooleanValue(RetDR("Reader2Ant2Enabled"), False)
                            AM.Reader2Ant2Pwr = GetDoubleValue(RetDR("Reader2Ant2Pwr"), 10)
                            AM.Reader2Ant2Sens = GetIntegerValue(RetDR("Reader2Ant2Sens"), -80)
                            AM.Reader2Ant3Enabled = GetBooleanValue(RetDR("Reader2Ant3Enabled"), False)
                            AM.Reader2Ant3Pwr = GetDoubleValue(RetDR("Reader2Ant3Pwr"), 10)
                            AM.Reader2Ant3Sens = GetIntegerValue(RetDR("Reader2Ant3Sens"), -80)
                            AM.Reader2Ant4Enabled = GetBooleanValue(RetDR("Reader2Ant4Enabled"), False)
                            AM.Reader2Ant4Pwr = GetDoubleValue(RetDR("Reader2Ant4Pwr"), 10)
                            AM.Reader2Ant4Sens = GetIntegerValue(RetDR("Reader2Ant4Sens"), -80)

                            AM.Reader3Ant1Enabled = GetBooleanValue(RetDR("Reader3Ant1Enabled"), False)
                            AM.Reader3Ant1Pwr = GetDoubleValue(RetDR("Reader3Ant1Pwr"), 10)
                            AM.Reader3Ant1Sens = GetIntegerValue(RetDR("Reader3Ant1Sens"), -80)
                            AM.Reader3Ant2Enabled = GetBooleanValue(RetDR("Reader3Ant2Enabled"), False)
                            AM.Reader3Ant2Pwr = GetDoubleValue(RetDR("Reader3Ant2Pwr"), 10)
                            AM.Reader3Ant2Sens = GetIntegerValue(RetDR("Reader3Ant2Sens"), -80)
                            AM.Reader3Ant3Enabled = GetBooleanValue(RetDR("Reader3Ant3Enabled"), False)
                            AM.Reader3Ant3Pwr = GetDoubleValue(RetDR("Reader3Ant3Pwr"), 10)
                            AM.Reader3Ant3Sens = GetIntegerValue(RetDR("Reader3Ant3Sens"), -80)
                            AM.Reader3Ant4Enabled = GetBooleanValue(RetDR("Reader3Ant4Enabled"), False)
                            AM.Reader3Ant4Pwr = GetDoubleValue(RetDR("Reader3Ant4Pwr"), 10)
                            AM.Reader3Ant4Sens = GetIntegerValue(RetDR("Reader3Ant4Sens"), -80)
                            ' This is the only assignment to the ByRef result, and it runs only
                            ' after all 36 fields have been read without error.
                            AntMstr = AM
#End Region
                            bRetVal = True
                        End Using
                    End Using
                End If

            Catch ex As Exception
                bRetVal = False
                ' This path only logs the message. Unlike DeleteAll and Insert, this method never
                ' writes ErrorMsg, so the caller's string stays unchanged on failure.
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error,
                    "DBManagerLocal._AntennaMaster_GetByAisle - Exception: {0}", ex.Message)
            End Try
        End Using

        Return bRetVal
    End Function

    ''' <summary>
    ''' Removes every row from AntennaMaster with an unfiltered DELETE and returns whether the
    ''' statement ran.
    ''' </summary>
    Public Shared _
        Function _AntennaMaster_DeleteAll(ByRef ErrorMsg As String) As Boolean
        ' With no initializer, the variable starts as False, which is the value returned when the
        ' connection cannot be opened.
        Dim bRetVal As Boolean

        Using SqlConn As New SqlClient.SqlConnection(Globals.GetCabineTrackLocalSqlConnectionString)

            '
            '  The simplest case....
            '
            Try
                If OpenConnection(SqlConn) Then

                    Using sqlCmd As New SqlClient.SqlCommand("DELETE [dbo].[AntennaMaster] ", SqlConn)

                        sqlCmd.Parameters.Clear()
                        sqlCmd.CommandText = "DELETE [dbo].[AntennaMaster] "
                        ' ExecuteNonQuery returns the number of rows deleted, so both an empty
                        ' table (0) and a full one (for example 5) give True, because both are
                        ' greater than -1.
                        bRetVal = -1 < sqlCmd.ExecuteNonQuery()

                    End Using
                End If

            Catch ex As Exception
                bRetVal = False
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error,
                    "DBManagerLocal._AntennaMaster_DeleteAll - Exception: {0}",
                    ex.Message + vbCrLf + ex.ToString)
                ' On failure the caller receives the exception message through ErrorMsg, while the
                ' log also gets the full ToString with its stack trace.
                ErrorMsg = ex.Message
            End Try
        End Using

        Return bRetVal
    End Function

    ''' <summary>
    ''' Inserts one AntennaMaster row per list item, reusing a single command and connection. It
    ''' returns True only if every insert in the loop completed.
    ''' </summary>
    Public Shared Function _AntennaMaster_Insert(ByVal AMlst As List(Of RenleTro.CabineTrack.Zenvilix.Core.AntennaMaster),
        ByRef ErrorMsg As String) As Boolean

        Dim bRetVal As Boolean = False
        Dim CurrRecCnt As Integer = -1
        Dim TotRecCnt As Integer = -1


        Using SqlConn As New SqlClient.SqlConnection(Globals.GetCabineTrackLocalSqlConnectionString)

            '
            '  The simplest case....
            '
            Try
                If OpenConnection(SqlConn) Then

                    Using sqlCmd As New SqlClient.SqlCommand("INSERT INTO [dbo].[AntennaMaster] " &
           "           ([Aisle] ,[AntennaConfig] ,[AisleACLastUpdate] ,[UseSensors] " &
           "		      ,[Reader1Ant1Enabled] ,[Reader1Ant1Pwr] ,[Reader1Ant1Sens] " &
           "           ,[Reader1Ant2Enabled] ,[Reader1Ant2Pwr] ,[Reader1Ant2Sens] " &
           "           ,[Reader1Ant3Enabled] ,[Reader1Ant3Pwr] ,[Reader1Ant3Sens] " &
           "           ,[Reader1Ant4Enabled] ,[Reader1Ant4Pwr] ,[Reader1Ant4Sens] " &
           "           ,[Reader2Ant1Enabled] ,[Reader2Ant1Pwr] ,[Reader2Ant1Sens] " &
           "           ,[Reader2Ant2Enabled] ,[Reader2Ant2Pwr] ,[Reader2Ant2Sens] " &
           "           ,[Reader2Ant3Enabled] ,[Reader2Ant3Pwr] ,[Reader2Ant3Sens] " &
           "           ,[Reader2Ant4Enabled] ,[Reader2Ant4Pwr] ,[Reader2Ant4Sens] " &
           "           ,[Reader3Ant1Enabled] ,[Reader3Ant1Pwr] ,[Reader3Ant1Sens] " &
           "           ,[Reader3Ant2Enabled] ,[Reader3Ant2Pwr] ,[Reader3Ant2Sens] " &
           "           ,[Reader3Ant3Enabled] ,[Reader3Ant3Pwr] ,[Reader3Ant3Sens] " &
           "           ,[Reader3Ant4Enabled] ,[Reader3Ant4Pwr] ,[Reader3Ant4Sens]) " &
           "     VALUES " &
           "           (@Aisle ,@AntennaConfig ,@AisleACLastUpdate ,@UseSensors " &
           "           ,@Reader1Ant1Enabled ,@Reader1Ant1Pwr ,@Reader1Ant1Sens " &
           "           ,@Reader1Ant2Enabled ,@Reader1Ant2Pwr ,@Reader1Ant2Sens " &
           "           ,@Reader1Ant3Enabled ,@Reader1Ant3Pwr ,@Reader1Ant3Sens " &
           "           ,@Reader1Ant4Enabled ,@Reader1Ant4Pwr ,@Reader1Ant4Sens " &
           "           ,@Reader2Ant1Enabled ,@Reader2Ant1Pwr ,@Reader2Ant1Sens " &
           "           ,@Reader2Ant2Enabled ,@Reader2Ant2Pwr ,@Reader2Ant2Sens " &
           "           ,@Reader2Ant3Enabled ,@Reader2Ant3Pwr ,@Reader2Ant3Sens " &
           "           ,@Reader2Ant4Enabled ,@Reader2Ant4Pwr ,@Reader2Ant4Sens " &
           "           ,@Reader3Ant1Enabled ,@Reader3Ant1Pwr ,@Reader3Ant1Sens " &
           "           ,@Reader3Ant2Enabled ,@Reader3Ant2Pwr ,@Reader3Ant2Sens " &
           "           ,@Reader3Ant3Enabled ,@Reader3Ant3Pwr ,@Reader3Ant3Sens " &
           "           ,@Reader3Ant4Enabled ,@Reader3Ant4Pwr ,@Reader3Ant4Sens) ", SqlConn)

                        ' This inner Try catches failures while building parameters or executing
                        ' inserts. The outer Try covers opening the connection and creating the
                        ' command, and the two log texts tell the paths apart.
                        Try

                            sqlCmd.CommandText = "INSERT INTO [dbo].[AntennaMaster] " &
           "           ([Aisle] ,[AntennaConfig] ,[AisleACLastUpdate] ,[UseSensors] " &
           "		      ,[Reader1Ant1Enabled] ,[Reader1Ant1Pwr] ,[Reader1Ant1Sens] " &
           "           ,[Reader1Ant2Enabled] ,[Reader1Ant2Pwr] ,[Reader1Ant2Sens] " &
           "           ,[Reader1Ant3Enabled] ,[Reader1Ant3Pwr] ,[Reader1Ant3Sens] " &
           "           ,[Reader1Ant4Enabled] ,[Reader1Ant4Pwr] ,[Reader1Ant4Sens] " &
           "           ,[Reader2Ant1Enabled] ,[Reader2Ant1Pwr] ,[Reader2Ant1Sens] " &
           "           ,[Reader2Ant2Enabled] ,[Reader2Ant2Pwr] ,[Reader2Ant2Sens] " &
           "           ,[Reader2Ant3Enabled] ,[Reader2Ant3Pwr] ,[Reader2Ant3Sens] " &
           "           ,[Reader2Ant4Enabled] ,[Reader2Ant4Pwr] ,[Reader2Ant4Sens] " &
           "           ,[Reader3Ant1Enabled] ,[Reader3Ant1Pwr] ,[Reader3Ant1Sens] " &
           "           ,[Reader3Ant2Enabled] ,[Reader3Ant2Pwr] ,[Reader3Ant2Sens] " &
           "           ,[Reader3Ant3Enabled] ,[Reader3Ant3Pwr] ,[Reader3Ant3Sens] " &
           "           ,[Reader3Ant4Enabled] ,[Reader3Ant4Pwr] ,[Reader3Ant4Sens]) " &
           "     VALUES " &
           "           (@Aisle ,@AntennaConfig ,@AisleACLastUpdate ,@UseSensors " &
           "           ,@Reader1Ant1Enabled ,@Reader1Ant1Pwr ,@Reader1Ant1Sens " &
           "           ,@Reader1Ant2Enabled ,@Reader1Ant2Pwr ,@Reader1Ant2Sens " &
           "           ,@Reader1Ant3Enabled ,@Reader1Ant3Pwr ,@Reader1Ant3Sens " &
           "           ,@Reader1Ant4Enabled ,@Reader1Ant4Pwr ,@Reader1Ant4Sens " &
           "           ,@Reader2Ant1Enabled ,@Reader2Ant1Pwr ,@Reader2Ant1Sens " &
           "           ,@Reader2Ant2Enabled ,@Reader2Ant2Pwr ,@Reader2Ant2Sens " &
           "           ,@Reader2Ant3Enabled ,@Reader2Ant3Pwr ,@Reader2Ant3Sens " &
           "           ,@Reader2Ant4Enabled ,@Reader2Ant4Pwr ,@Reader2Ant4Sens " &
           "           ,@Reader3Ant1Enabled ,@Reader3Ant1Pwr ,@Reader3Ant1Sens " &
           "           ,@Reader3Ant2Enabled ,@Reader3Ant2Pwr ,@Reader3Ant2Sens " &
           "           ,@Reader3Ant3Enabled ,@Reader3Ant3Pwr ,@Reader3Ant3Sens " &
           "           ,@Reader3Ant4Enabled ,@Reader3Ant4Pwr ,@Reader3Ant4Sens) "

                            '
                            ' Clear the parameters and add them (to the command) from the object
                            '
                            For Each iAM In AMlst
                                ' The parameters must be cleared on every pass. Otherwise the
                                ' second item would add a second set of same-named parameters to
                                ' the command, and the statement would fail.
                                sqlCmd.Parameters.Clear()
                                ' The record carries no aisle settings: its station is the aisle, and
                                ' the columns it has no value for get NULL.
                                sqlCmd.Parameters.AddWithValue("@Aisle", iAM.StationName)
                                ' AntennaConfig and UseSensors are always written as NULL by this
                                ' method, whatever the item holds.
                                sqlCmd.Parameters.AddWithValue("@AntennaConfig", DBNull.Value)
                                ' The item's TimeStamp is stored in the AisleACLastUpdate column.
                                sqlCmd.Parameters.AddWithValue("@AisleACLastUpdate", iAM.TimeStamp)
                                sqlCmd.Parameters.AddWithValue("@UseSensors", DBNull.Value)
                                ' Each parameter name must match a placeholder in the VALUES list.
                                ' The 36 antenna parameters follow the same reader-then-antenna
                                ' order as the column list.
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant1Enabled", iAM.Reader1Ant1Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant1Pwr", iAM.Reader1Ant1Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant1Sens", iAM.Reader1Ant1Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant2Enabled", iAM.Reader1Ant2Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant2Pwr", iAM.Reader1Ant2Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant2Sens", iAM.Reader1Ant2Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant3Enabled", iAM.Reader1Ant3Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant3Pwr", iAM.Reader1Ant3Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant3Sens", iAM.Reader1Ant3Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant4Enabled", iAM.Reader1Ant4Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant4Pwr", iAM.Reader1Ant4Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader1Ant4Sens", iAM.Reader1Ant4Sens)

                                sqlCmd.Parameters.AddWithValue("@Reader2Ant1Enabled", iAM.Reader2Ant1Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant1Pwr", iAM.Reader2Ant1Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant1Sens", iAM.Reader2Ant1Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant2Enabled", iAM.Reader2Ant2Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant2Pwr", iAM.Reader2Ant2Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant2Sens", iAM.Reader2Ant2Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant3Enabled", iAM.Reader2Ant3Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant3Pwr", iAM.Reader2Ant3Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant3Sens", iAM.Reader2Ant3Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant4Enabled", iAM.Reader2Ant4Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant4Pwr", iAM.Reader2Ant4Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader2Ant4Sens", iAM.Reader2Ant4Sens)

                                sqlCmd.Parameters.AddWithValue("@Reader3Ant1Enabled", iAM.Reader3Ant1Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant1Pwr", iAM.Reader3Ant1Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant1Sens", iAM.Reader3Ant1Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant2Enabled", iAM.Reader3Ant2Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant2Pwr", iAM.Reader3Ant2Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant2Sens", iAM.Reader3Ant2Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant3Enabled", iAM.Reader3Ant3Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant3Pwr", iAM.Reader3Ant3Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant3Sens", iAM.Reader3Ant3Sens)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant4Enabled", iAM.Reader3Ant4Enabled)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant4Pwr", iAM.Reader3Ant4Pwr)
                                sqlCmd.Parameters.AddWithValue("@Reader3Ant4Sens", iAM.Reader3Ant4Sens)

                                ' Each item runs as its own statement with no transaction around
                                ' the loop. If the third of five items fails, the first two rows
                                ' stay in the table while the method returns False.
                                CurrRecCnt = sqlCmd.ExecuteNonQuery
                                TotRecCnt += CurrRecCnt
                            Next
                            ' An empty list skips the loop entirely and still returns True, with
                            ' no rows written.
                            bRetVal = True

                        Catch ex As Exception
                            ' After a failed insert, the remaining items are not attempted, and
                            ' the caller gets the message through ErrorMsg.
                            bRetVal = False
                            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error,
                                "DBManagerLocal._AntennaMaster_Insert(using SQLConn) - Exception: {0}",
                                ex.Message + vbCrLf + ex.ToString)
                            ErrorMsg = ex.Message

                        End Try

                    End Using
                End If

            Catch ex As Exception
                ' This path is reached when creating the command throws. A failed open does not
                ' reach it, because OpenConnection catches its own exceptions and returns False.
                bRetVal = False
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error,
                    "DBManagerLocal._AntennaMaster_Insert(using SQLCmd) - Exception: {0}",
                    ex.Message + vbCrLf + ex.ToString)
                ErrorMsg = ex.Message
            End Try
        End Using

        Return bRetVal

    End Function


    ''' <summary>
    ''' Plain holder of one cycle-count location record, with public fields and no database access
    ''' in this class.
    ''' </summary>
    Public Class CycleCountLocations

        Public RecId As Int64
        Public CyclCntMstrId As Integer
        Public Warehouse As String
        Public Aisle As String
        Public Bay As String
        Public Counted As Boolean
        Public CountDate As Date
        Public Status As String
        Public IsFirst As Boolean
        Public IsLast As Boolean
        Public TimeStamp As Date
        ''' <summary>
        ''' The parameterless constructor leaves every field at its default: Nothing for the
        ''' strings, False for the flags, 0 for the ids and Date.MinValue for the dates.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The parameters have the same names as the fields, so Me. is what directs each value to
        ''' its field instead of back to the parameter.
        ''' </summary>
        Public Sub New(ByVal RecId As Int64, ByVal CyclCntMstrId As Integer, ByVal Warehouse As String,
                       ByVal Aisle As String, ByVal Bay As String,
                       ByVal Counted As Boolean, ByVal CountDate As Date, ByVal Status As String,
                       ByVal IsFirst As Boolean, ByVal IsLast As Boolean, ByVal TimeStamp As Date)

            Me.RecId = RecId
            Me.CyclCntMstrId = CyclCntMstrId
            Me.Warehouse = Warehouse
            Me.Aisle = Aisle
            Me.Bay = Bay
            Me.Counted = Counted
            Me.CountDate = CountDate
            Me.Status = Status
            Me.IsFirst = IsFirst
            Me.IsLast = IsLast
            Me.TimeStamp = TimeStamp

        End Sub

    End Class

    ''' <summary>
    ''' Holds totals of aisles and bays, together with how many of each have been counted.
    ''' </summary>
    Public Class LocationCountStats
        Public Aisles As Integer
        Public AislesCounted As Integer
        Public Bays As Integer
        Public BaysCounted As Integer

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Only the two totals are set here, so AislesCounted and BaysCounted start at 0 until the
        ''' caller fills them.
        ''' </summary>
        Public Sub New(ByVal AisleCnt As Integer, ByVal BaysCnt As Integer)
            Me.Aisles = AisleCnt
            Me.Bays = BaysCnt
        End Sub

    End Class

    ''' <summary>
    ''' Returns whether a connection built from the given string can be opened. With no As clause,
    ''' the declared return type is Object, which wraps the Boolean result.
    ''' </summary>
    Friend Shared Function CheckSQLConnection(ByVal ConnectionStr As String)

        Dim bRetVal As Boolean = False
        Using SqlConn As New SqlClient.SqlConnection(ConnectionStr)
            bRetVal = OpenConnection(SqlConn)
            SqlConn.Close()
        End Using

        ' The result is logged at Debug level together with the connection string that was tested.
        RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Debug,
            "CabineTrackCoreService.CheckSQLConnection: ConnStr: {0},  Result: {1} ",
            ConnectionStr, bRetVal.ToString)
        Return bRetVal
    End Function


    ''' <summary>
    ''' Opens a connection owned by the caller and returns True only when it reaches the Open state.
    ''' It never throws; on failure it logs and returns False. Callers keep responsibility for
    ''' disposing the connection.
    ''' </summary>
    Friend Shared Function OpenConnection(ByVal Conn As SqlClient.SqlConnection, Optional ByRef ErrMsg As String = "") As Boolean

        Dim bRetVal As Boolean = False
        Try
            Conn.Open()
            ' The state is checked after Open, so success depends on the connection actually being
            ' open rather than just on the absence of an exception.
            bRetVal = (Conn.State = ConnectionState.Open)
        Catch ex As Exception
            bRetVal = False
            ' ErrMsg is optional, and none of the callers in this class pass it, so for them the
            ' message reaches only the log.
            ErrMsg = ex.Message
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error,
                "CabineTrackCoreService.OpenConnection - Exception: {0}", ex.Message)
        End Try

        Return bRetVal
    End Function

End Class
