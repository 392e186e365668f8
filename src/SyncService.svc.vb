Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports CommonUtilities
Imports CVPSnet.CVPS_DAL.SystemHandler
Imports CVPSnet.CVPS_DAL.FingerPrinterHandler
Imports CVPSnet.CVPS_Objects

''' <summary>
''' Implements ISyncService by forwarding each operation to a DAL object that the method creates for
''' itself, so the logger field is the only state the methods share. Incoming data arrives as a
''' schema string and an XML string, either separately or paired in a DataSetXML. It is rebuilt into
''' a DataSet before anything is saved. Outgoing data takes the reverse path: a DAL DataSet is
''' serialized into a DataSetXML. Exceptions raised inside the Try blocks are logged and turned into
''' Nothing, False or empty results, so callers must check the returned value rather than expect a
''' fault.
''' </summary>
Public Class SyncService
    Implements ISyncService
    ''' <summary>
    ''' Logger used by every method of the instance. Each catch block logs the class's full name and
    ''' the current method name, both obtained through reflection, together with the exception. A
    ''' failure in UploadDrivers is therefore logged under the full type name followed by " -
    ''' UploadDrivers", which is the text to search for.
    ''' </summary>
    Private m_log As LogHandler = New LogHandler("CVPS")

    ''' <summary>
    ''' Saves each incoming table whose name appears in the table list returned by the DAL, and
    ''' answers with a comma-separated list of the saved names. Incoming tables that are not listed
    ''' are ignored, and listed tables that are absent from the payload are skipped. The result is
    ''' assigned only after the loop finishes. Any exception, even one raised after some tables were
    ''' already saved, therefore makes the method return an empty string, which the caller cannot
    ''' tell apart from a payload that matched no table.
    ''' </summary>
    Public Function SyncData(ByVal ClientID As String, ByVal XMLSchema As String, ByVal XML As String) As String Implements ISyncService.SyncData
        Dim ret As String = String.Empty

        Dim dsXML As New DataSet
        Dim lUpdatedTableNames As String = String.Empty
        ' Passed unchanged to RetrieveTable. The loop below relies only on each returned row
        ' having a TableName column.
        Dim lTablesName() As String = {"Sync", "TableName"}

        Dim dal As New SyncDAL

        Try
            ' The schema has to be loaded before the data. ReadXml then fills the tables and
            ' columns the sender declared instead of inferring a structure from the XML. Without
            ' this, column types and table names could differ from those the SaveTable calls
            ' expect. A malformed schema or XML throws here and leaves the result empty.
            dsXML.ReadXmlSchema(New System.IO.StringReader(XMLSchema))
            dsXML.ReadXml(New System.IO.StringReader(XML))

            For Each dr As DataRow In dal.RetrieveTable(lTablesName, Nothing, Nothing).Rows
                ' The lookup uses the table name stored in the DAL row, so the sender's table
                ' names must match the names kept in that list.
                If dsXML.Tables.Contains(dr("TableName")) Then
                    dal.SaveTable(dr("TableName"), dsXML.Tables(dr("TableName")), Nothing, Nothing)
                    ' Builds the result in DAL row order, not XML order. Example: the list holds
                    ' A, B and C, and the upload contains C and A. The first match gives "A" and
                    ' the second gives "A,C".
                    lUpdatedTableNames = If(String.IsNullOrEmpty(lUpdatedTableNames), dr("TableName"), String.Format("{0},{1}", lUpdatedTableNames, dr("TableName")))
                End If
            Next

            ret = lUpdatedTableNames
        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally

        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Passes the client identifier straight to OnlineValidationsDAL and returns its list. On an
    ''' exception the result is set to Nothing after logging. A Nothing result can therefore come
    ''' either from the DAL or from a logged failure.
    ''' </summary>
    Public Function RetrieveSubmittedValidations(ByVal ClientID As String) As List(Of SubmittedValidation) Implements ISyncService.RetrieveSubmittedValidations
        Dim ret As List(Of SubmittedValidation) = Nothing
        Dim dal As New OnlineValidationsDAL
        Try
            ret = dal.RetrieveSubmittedValidations(ClientID)
        Catch ex As Exception
            ret = Nothing
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Forwards the validation identifier and its end result to OnlineValidationsDAL and returns
    ''' the DAL's Boolean. False is returned both when the DAL reports False and when the call
    ''' throws; only the second case is logged here.
    ''' </summary>
    Public Function CompleteSubmittedValidation(ByVal SubmittedValidationID As String, ByVal EndResult As String) As Boolean Implements ISyncService.CompleteSubmittedValidation
        Dim ret As Boolean = False
        Dim dal As New OnlineValidationsDAL

        Try
            ret = dal.CompleteSubmittedValidation(SubmittedValidationID, EndResult)
        Catch ex As Exception
            ret = False
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Serializes the reservations DataSet for a lot into a DataSetXML holding the schema and the
    ''' data as two strings. A receiver restores it by reading the schema first and then the XML, as
    ''' the upload methods in this class do. Nothing is returned in three cases: the DAL gives
    ''' Nothing (logged as an error), the DataSet has no tables (not logged), or an exception
    ''' occurs. The begin and end lines are written outside the Try, so they appear in the log even
    ''' when the call fails.
    ''' </summary>
    Public Function RetrieveReservationsByLotID(ByVal LotID As String, ByVal EndResult As String) As DataSetXML Implements ISyncService.RetrieveReservationsByLotID
        Dim dal As New CVPSnet.CVPS_DAL.ValetHandler.ReservationsDAL
        Dim dsExpressReservationXML As DataSetXML = Nothing
        m_log.Info(String.Format("Begin {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
        m_log.Info(String.Format("LotID : {0}", LotID))
        Dim ds As DataSet

        Try
            ds = dal.RetrieveReservationsByLotID(LotID, Nothing)
            If ds IsNot Nothing Then

                ' A DataSet with zero tables yields Nothing rather than an empty payload. Callers
                ' therefore receive Nothing for "no data" as well as for errors.
                If ds.Tables.Count > 0 Then

                    dsExpressReservationXML = New DataSetXML

                    dsExpressReservationXML.XMLSchema = ds.GetXmlSchema
                    dsExpressReservationXML.XML = ds.GetXml

                    ' The whole serialized payload is written at debug level, so the size of this
                    ' log line grows with the number of reservations returned.
                    m_log.Debug(String.Format("{0} : {1}", "XML", dsExpressReservationXML.XML))

                End If

            Else

                m_log.Error("ds is nothing")

            End If
        Catch ex As Exception

            ' Resetting here means a failure while reading the XML discards a DataSetXML that
            ' already had its schema assigned, so the caller never gets a half-filled object.
            dsExpressReservationXML = Nothing

            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)

        Finally
            dal = Nothing
            ds = Nothing
        End Try

        m_log.Info(String.Format("Ending {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
        Return dsExpressReservationXML
    End Function

    ''' <summary>
    ''' Passes the reservation identifier, a 0 and two Nothing arguments to
    ''' ReservationsDAL.UpdateReservationsWithSync and returns its result. If that call throws, the
    ''' method returns False after logging.
    ''' </summary>
    Public Function UpdateReservationsWithSync(ByVal ReservationsID As Long, ByVal EndResult As String) As Boolean Implements ISyncService.UpdateReservationsWithSync
        Dim ret As Boolean
        Dim dal As New CVPSnet.CVPS_DAL.ValetHandler.ReservationsDAL

        Try
            ret = dal.UpdateReservationsWithSync(ReservationsID, 0, Nothing, Nothing)
        Catch ex As Exception
            ret = False
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Uses the same serialization and the same zero-table rule as RetrieveReservationsByLotID, but
    ''' reads the data from CompaniesDAL.RetrieveCompaniesWithoutLotID. A Nothing DataSet is not
    ''' logged here. Nothing from this method can mean no DataSet, no tables, or a logged exception.
    ''' The begin line is written inside the Try and the end line after it.
    ''' </summary>
    Public Function RetrieveCompanies(ByVal LotID As String) As DataSetXML Implements ISyncService.RetrieveCompanies
        Dim dsCompaniesXML As DataSetXML = Nothing
        Dim dal As New CVPSnet.CVPS_DAL.ReservationsHandler.CompaniesDAL
        Dim ds As DataSet = Nothing

        Try
            m_log.Info(String.Format("Begining {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
            m_log.Info(String.Format("LotID : {0}", LotID))
            ds = dal.RetrieveCompaniesWithoutLotID(LotID)
            If ds IsNot Nothing Then

                If ds.Tables.Count > 0 Then

                    dsCompaniesXML = New DataSetXML

                    dsCompaniesXML.XMLSchema = ds.GetXmlSchema
                    dsCompaniesXML.XML = ds.GetXml

                End If

            End If

        Catch ex As Exception
            dsCompaniesXML = Nothing
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing

        End Try

        m_log.Info(String.Format("Ending {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
        Return dsCompaniesXML
    End Function

    ''' <summary>
    ''' Forwards the company identifier and the lot to CompaniesDAL.UpdateCompanyWithLotID. The
    ''' result is the DAL's Boolean, or False when the call throws.
    ''' </summary>
    Public Function UpdateCompanyWithLotID(ByVal CompanyID As Long, ByVal LotID As String) As Boolean Implements ISyncService.UpdateCompanyWithLotID
        Dim ret As Boolean
        Dim dal As New CVPSnet.CVPS_DAL.ReservationsHandler.CompaniesDAL

        Try
            ret = dal.UpdateCompanyWithLotID(CompanyID, LotID)
        Catch ex As Exception
            ret = False
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Serializes the DataSet that MasterDriversDAL.RetrieveVehiclesAndDrivers returns for the lot.
    ''' It has the same Nothing cases as RetrieveCompanies and writes no begin or end log lines.
    ''' </summary>
    Public Function RetrieveVehiclesAndDriversByLotID(ByVal LotID As String) As DataSetXML Implements ISyncService.RetrieveVehiclesAndDriversByLotID
        Dim dsVehiclesDriversXML As DataSetXML = Nothing
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterDriversDAL
        Dim ds As DataSet

        Try

            ds = dal.RetrieveVehiclesAndDrivers(LotID)
            If ds IsNot Nothing Then

                If ds.Tables.Count > 0 Then

                    dsVehiclesDriversXML = New DataSetXML

                    dsVehiclesDriversXML.XMLSchema = ds.GetXmlSchema
                    dsVehiclesDriversXML.XML = ds.GetXml

                End If

            End If

        Catch ex As Exception
            dsVehiclesDriversXML = Nothing
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing

        End Try

        Return dsVehiclesDriversXML
    End Function


    ''' <summary>
    ''' Calls MasterDriversDAL.UpdateVehiclesDriversWithSync with the driver, vehicle and
    ''' vehicle-driver identifiers, and -1 in the fifth position.
    ''' UpdateFrequentParkerActivityWithSync calls the same DAL method the other way round: -1, -1
    ''' and an empty string for those three, and its activity identifier fifth. Any change to that
    ''' DAL method's parameter order therefore affects both service operations.
    ''' </summary>
    Public Function UpdateVehicleDriverWithSync(ByVal LotID As String, ByVal MasterDriverID As Long, ByVal MasterVehicleID As Long, ByVal MasterVehicleDriverID As String) As Boolean Implements ISyncService.UpdateVehicleDriverWithSync
        Dim ret As Boolean
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterDriversDAL

        Try
            ret = dal.UpdateVehiclesDriversWithSync(LotID, MasterDriverID, MasterVehicleID, MasterVehicleDriverID, -1, Nothing, Nothing)
        Catch ex As Exception
            ret = False
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Reuses the DAL method of UpdateVehicleDriverWithSync, with the activity identifier as the
    ''' only real identifier passed. Returns the DAL result, or False when the call throws.
    ''' </summary>
    Public Function UpdateFrequentParkerActivityWithSync(ByVal LotID As String, ByVal MasterFrequentParkerActivityID As Long) As Boolean Implements ISyncService.UpdateFrequentParkerActivityWithSync
        Dim ret As Boolean
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterDriversDAL

        Try
            ret = dal.UpdateVehiclesDriversWithSync(LotID, -1, -1, String.Empty, MasterFrequentParkerActivityID, Nothing, Nothing)
        Catch ex As Exception
            ret = False
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Rebuilds the uploaded driver table, converts its rows to Driver objects and writes each one
    ''' through MasterDriversDAL, with WCF_Service as the user name argument. The returned list
    ''' holds the drivers whose DAL call did not throw; failed drivers are logged and removed. Only
    ''' the first table of the payload is read. Nothing is returned when there is nothing to process
    ''' or when reading or conversion fails.
    ''' </summary>
    Public Function UploadDrivers(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of Driver) Implements ISyncService.UploadDrivers
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterDriversDAL
        Dim lDrivers As New List(Of Driver)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            ' Discards the list created at declaration. Every exit taken before conversion,
            ' whether there is no payload, no table or no row, therefore returns Nothing rather
            ' than an empty list.
            lDrivers = Nothing

            If dsXML IsNot Nothing Then

                ' Schema first, then data, for the same reason as in SyncData. A malformed schema
                ' or XML throws here, the outer catch logs it, and the result stays Nothing.
                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                ' The payload is logged before it is parsed, so XML that fails to parse is still
                ' visible in the log.
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        ' Only Tables(0) is considered; any further tables in the payload are
                        ' ignored.
                        If ds.Tables(0).Rows.Count > 0 Then

                            ' ConvertToList maps the rows to Driver objects. If it throws, the
                            ' outer catch handles it, and Nothing is returned because lDrivers has
                            ' not been assigned yet.
                            lDrivers = ConnectionHelper.ConvertToList(Of Driver)(ds.Tables(0))

                            If lDrivers IsNot Nothing Then

                                If lDrivers.Count > 0 Then

                                    ' Iterates over an array copy because the catch below removes
                                    ' failed drivers from lDrivers. Removing items from a List
                                    ' while enumerating that same List throws
                                    ' InvalidOperationException, which would abort the remaining
                                    ' drivers.
                                    For Each dr As Driver In lDrivers.ToArray()

                                        Try
                                            m_log.Info("Processing Driver!")
                                            m_log.Info(String.Format("{0} : {1}", "MasterDriverID", dr.MasterDriverID))
                                            m_log.Info(String.Format("{0} : {1}", "DriverID", dr.DriverID))
                                            m_log.Info(String.Format("{0} : {1}", "License", dr.License))
                                            m_log.Info(String.Format("{0} : {1}", "FirstName", dr.FirstName))
                                            m_log.Info(String.Format("{0} : {1}", "LastName", dr.LastName))
                                            m_log.Info(String.Format("{0} : {1}", "LotID", LotID))

                                            ' The master identifier chooses the action. A driver
                                            ' with MasterDriverID 57 is sent as UPDATE; one with 0
                                            ' or a negative value is sent as INSERT. The DAL also
                                            ' receives the fixed user name, a 0, two Nothing
                                            ' values and the lot.
                                            If dr.MasterDriverID > 0 Then
                                                dal.AddUpdateOrDeleteDriverWithoutCC(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LotID)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteDriver")
                                            Else
                                                dal.AddUpdateOrDeleteDriverWithoutCC(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LotID)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteDriver")
                                            End If

                                            ' Logged again after the DAL call, so the log shows
                                            ' the identifier as it stands after the write, next to
                                            ' the value logged before it.
                                            m_log.Info(String.Format("{0} : {1}", "MasterDriverID", dr.MasterDriverID))

                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' Failure is handled per driver: the exception is
                                            ' logged, the driver is dropped from the returned
                                            ' list, and the loop continues. The caller can
                                            ' identify failed uploads by their absence, and the
                                            ' outer catch is not involved.
                                            lDrivers.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("ldrivers.Count = 0")
                                End If

                            Else
                                m_log.Info("ldrivers Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        ' The result is Nothing, the full converted list, or that list minus the drivers whose DAL
        ' call threw.
        Return lDrivers
    End Function

    ''' <summary>
    ''' Follows the same flow as UploadDrivers for Vehicle objects, writing through
    ''' MasterVehicleDAL.AddUpdateOrDeleteVehicle, which takes one more Nothing argument before the
    ''' lot. Vehicles that throw are removed from the returned list. Nothing is returned when there
    ''' is no payload, no row, or a parse or conversion failure.
    ''' </summary>
    Public Function UploadVehicles(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of Vehicle) Implements ISyncService.UploadVehicles
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterVehicleDAL
        Dim lVehicles As New List(Of Vehicle)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            ' Same reset as in UploadDrivers: exits taken before conversion return Nothing, not
            ' the empty list built at declaration.
            lVehicles = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lVehicles = ConnectionHelper.ConvertToList(Of Vehicle)(ds.Tables(0))

                            If lVehicles IsNot Nothing Then

                                If lVehicles.Count > 0 Then

                                    ' Uses an array copy for the same reason as in UploadDrivers:
                                    ' the catch removes items from lVehicles during the loop.
                                    For Each v As Vehicle In lVehicles.ToArray()

                                        Try
                                            m_log.Info("Processing Vehicle!")
                                            m_log.Info(String.Format("{0} : {1}", "MasterVehicleID", v.MasterVehicleID))
                                            m_log.Info(String.Format("{0} : {1}", "VehicleID", v.VehicleID))
                                            m_log.Info(String.Format("{0} : {1}", "License", v.License))
                                            m_log.Info(String.Format("{0} : {1}", "LicenseState", v.LicenseStateAbbrev))
                                            m_log.Info(String.Format("{0} : {1}", "FirstName", v.FirstName))
                                            m_log.Info(String.Format("{0} : {1}", "LastName", v.LastName))
                                            m_log.Info(String.Format("{0} : {1}", "LotID", LotID))

                                            ' A MasterVehicleID above zero means UPDATE. For
                                            ' example, 310 updates, while 0 or a negative value
                                            ' inserts.
                                            If v.MasterVehicleID > 0 Then
                                                dal.AddUpdateOrDeleteVehicle(v, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, Nothing, LotID)
                                                m_log.Info("After Update!")
                                            Else
                                                dal.AddUpdateOrDeleteVehicle(v, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, Nothing, LotID)
                                                m_log.Info("After Insert!")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "MasterVehicleID", v.MasterVehicleID))

                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' Removes only the failing vehicle; the others stay in
                                            ' the returned list in their original order.
                                            lVehicles.Remove(v)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lVehicles.Count = 0")
                                End If

                            Else
                                m_log.Info("lVehicles Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lVehicles
    End Function


    ''' <summary>
    ''' Unlike the other uploads, this reads DataRows directly and returns one string per row
    ''' instead of objects. A row gives "VehicleDriverID,MasterVehicleDriverID" when the DAL returns
    ''' True and MasterVehicleDriverID is non-empty; otherwise it gives an error message. Example: a
    ''' row with VehicleDriverID 12 and MasterVehicleDriverID M7 that saves gives "12,M7". A missing
    ''' payload or an empty first table returns an empty list, while a failure outside the row loop
    ''' returns Nothing.
    ''' </summary>
    Public Function UploadVehiclesDrivers(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of String) Implements ISyncService.UploadVehiclesDrivers
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterVehicleDAL
        Dim ds As New DataSet
        Dim MasterDriverID As Long = 0
        Dim MasterVehicleID As Long = 0
        Dim MasterVehicleDriverID As String = String.Empty
        Dim VehicleDriverID As Long = 0

        ' retVal is overwritten by each row's DAL call and read only right after that call within
        ' the same row.
        Dim retVal As Boolean
        Dim lstVehDrivers As New List(Of String)

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))


            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            For Each dr As DataRow In ds.Tables(0).Rows

                                Try
                                    ' These values go through implicit conversion to Long. A
                                    ' DBNull or a missing column here, or in VehicleDriverID,
                                    ' throws, and the row is reported through the catch.
                                    ' MasterVehicleDriverID is the only column checked for DBNull;
                                    ' a DBNull there is treated as empty.
                                    MasterDriverID = dr("MasterDriverID")
                                    MasterVehicleID = dr("MasterVehicleID")
                                    If IsDBNull(dr("MasterVehicleDriverID")) = False Then
                                        MasterVehicleDriverID = dr("MasterVehicleDriverID")
                                    Else
                                        MasterVehicleDriverID = String.Empty
                                    End If

                                    VehicleDriverID = dr("VehicleDriverID")

                                    m_log.Info(String.Format("{0} : {1}", "MasterDriverID", MasterDriverID))
                                    m_log.Info(String.Format("{0} : {1}", "MasterVehicleID", MasterVehicleID))
                                    m_log.Info(String.Format("{0} : {1}", "MasterVehicleDriverID", MasterVehicleDriverID))
                                    m_log.Info(String.Format("{0} : {1}", "VehicleDriverID", VehicleDriverID))

                                    ' A present MasterVehicleDriverID sends UPDATE. An empty one
                                    ' sends INSERT, with the empty string passed as the
                                    ' identifier.
                                    If Not String.IsNullOrEmpty(MasterVehicleDriverID) Then
                                        m_log.Info("Entering Update.")
                                        retVal = dal.AddUpdateOrDeleteMasterVehicleDriver(MasterVehicleID, MasterDriverID, MasterVehicleDriverID, Enums.Actions.UPDATE, Nothing, 0, String.Empty, Nothing, Nothing, LotID)
                                    Else
                                        m_log.Info("Entering Insert.")
                                        retVal = dal.AddUpdateOrDeleteMasterVehicleDriver(MasterVehicleID, MasterDriverID, MasterVehicleDriverID, Enums.Actions.INSERT, Nothing, 0, String.Empty, Nothing, Nothing, LotID)
                                    End If

                                    ' For an insert the identifier starts empty. Such a row counts
                                    ' as a success only if MasterVehicleDriverID is non-empty when
                                    ' this test runs. Otherwise, just as when the DAL returns
                                    ' False, an error string naming the identifier is added.
                                    If retVal And Not String.IsNullOrEmpty(MasterVehicleDriverID) Then
                                        lstVehDrivers.Add(String.Format("{0},{1}", VehicleDriverID, MasterVehicleDriverID))
                                        m_log.Info(String.Format("VehicleDriverID:{0},MasterVehicleDriverID:{1}", VehicleDriverID, MasterVehicleDriverID))
                                    Else
                                        lstVehDrivers.Add(String.Format("Error processing MasterVehicleDriverID = {0} - {1}", MasterVehicleDriverID, "At Method DAL.AddUpdateOrDeleteMasterVehicleDriver"))
                                        m_log.Error(String.Format("Error processing MasterVehicleDriverID = {0} - {1}", MasterVehicleDriverID, "At Method DAL.AddUpdateOrDeleteMasterVehicleDriver"))
                                    End If
                                Catch ex As Exception
                                    m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                    ' The row's error text carries ex.Message.
                                    ' MasterVehicleDriverID is empty here if the failure came
                                    ' before it was read, because Finally cleared it after the
                                    ' previous row.
                                    lstVehDrivers.Add(String.Format("Error processing MasterVehicleDriverID = {0} - {1}", MasterVehicleDriverID, ex.Message))
                                Finally
                                    ' Clearing after each row stops one row's identifiers from
                                    ' leaking into the logs or error strings of a later row that
                                    ' fails early.
                                    MasterDriverID = 0
                                    MasterVehicleID = 0
                                    MasterVehicleDriverID = String.Empty

                                End Try

                            Next

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")

                        End If
                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            ' Row failures are caught inside the loop, so this catch handles failures outside it,
            ' such as reading the payload. The whole result becomes Nothing, and any lines already
            ' collected are discarded.
            retVal = False
            lstVehDrivers = Nothing
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lstVehDrivers
    End Function


    ''' <summary>
    ''' Follows the same flow as UploadDrivers for FrequentParkerActivity objects, writing through
    ''' FrequentParkerDAL.AddUpdateOrDeleteFrequentParkerActivityAtMaster. Instead of a user name
    ''' string, each call gets a new AuthenticatedUserInformation with Username "WCF Service" (with
    ''' a space, not an underscore) and UserID 1, followed by Nothing. Activities whose call throws
    ''' are removed from the returned list.
    ''' </summary>
    Public Function UploadFrequentParkerActivities(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of FrequentParkerActivity) Implements ISyncService.UploadFrequentParkerActivities
        Dim dal As New CVPSnet.CVPS_DAL.ParkingHandler.FrequentParkerDAL
        Dim lFrequentParkerActivities As New List(Of FrequentParkerActivity)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            ' Exits taken before conversion return Nothing, matching the other typed upload
            ' methods.
            lFrequentParkerActivities = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lFrequentParkerActivities = ConnectionHelper.ConvertToList(Of FrequentParkerActivity)(ds.Tables(0))

                            If lFrequentParkerActivities IsNot Nothing Then

                                If lFrequentParkerActivities.Count > 0 Then

                                    ' Uses an array copy because failing activities are removed
                                    ' from lFrequentParkerActivities inside the loop.
                                    For Each fpa As FrequentParkerActivity In lFrequentParkerActivities.ToArray()

                                        Try
                                            m_log.Info("Processing FrequentParkerActivity!")
                                            m_log.Info(String.Format("{0} : {1}", "MasterFrequentParkerActivityID", fpa.MasterFrequentParkerActivityID))
                                            m_log.Info(String.Format("{0} : {1}", "FrequentParkerActivityID", fpa.FrequentParkerActivityID))
                                            m_log.Info(String.Format("{0} : {1}", "CheckIn_DateTime", fpa.CheckIn_DateTime.ToString))
                                            m_log.Info(String.Format("{0} : {1}", "LotId", fpa.LotId))
                                            m_log.Info(String.Format("{0} : {1}", "MasterDriverID", fpa.MasterDriverID))
                                            m_log.Info(String.Format("{0} : {1}", "MasterVehicleID", fpa.MasterVehicleID))
                                            m_log.Info(String.Format("{0} : {1}", "PaidDateTime", fpa.PaidDateTime.ToString))
                                            m_log.Info(String.Format("{0} : {1}", "LotId", fpa.LotId))
                                            m_log.Info(String.Format("{0} : {1}", "ParkingTransID", fpa.ParkingTransID))
                                            m_log.Info(String.Format("{0} : {1}", "Points", fpa.Points))
                                            m_log.Info(String.Format("{0} : {1}", "Status", fpa.Status))
                                            m_log.Info(String.Format("{0} : {1}", "TicketNumber", fpa.TicketNumber))
                                            m_log.Info(String.Format("{0} : {1}", "TotalFee", fpa.TotalFee))

                                            ' MasterFrequentParkerActivityID decides the action:
                                            ' above zero means UPDATE, zero or below means INSERT.
                                            If fpa.MasterFrequentParkerActivityID > 0 Then
                                                dal.AddUpdateOrDeleteFrequentParkerActivityAtMaster(fpa, Enums.Actions.UPDATE, New AuthenticatedUserInformation With {.Username = "WCF Service", .UserID = 1}, Nothing)
                                                m_log.Info("After Update!")
                                            Else
                                                dal.AddUpdateOrDeleteFrequentParkerActivityAtMaster(fpa, Enums.Actions.INSERT, New AuthenticatedUserInformation With {.Username = "WCF Service", .UserID = 1}, Nothing)
                                                m_log.Info("After Insert!")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "MasterFrequentParkerActivityID", fpa.MasterFrequentParkerActivityID))

                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' A failing activity is logged and dropped from the
                                            ' returned list, and processing continues with the
                                            ' next one.
                                            lFrequentParkerActivities.Remove(fpa)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lFrequentParkerActivities.Count = 0")
                                End If

                            Else
                                m_log.Info("lFrequentParkerActivities Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lFrequentParkerActivities
    End Function


    ''' <summary>
    ''' Deletes the master vehicle-driver links listed in the payload's first table and returns True
    ''' if at least one delete returned True. Rows with a DBNull or empty MasterVehicleDriverID are
    ''' skipped. Rows whose delete returns False or throws are only logged. Example: rows A (delete
    ''' returns False), B (returns True) and a DBNull row give True. Rows that all fail, an empty
    ''' table or a missing payload give False.
    ''' </summary>
    Public Function DeleteVehiclesDrivers(ByVal LotID As String, ByVal dsXML As DataSetXML) As Boolean Implements ISyncService.DeleteVehiclesDrivers
        Dim dal As New CVPSnet.CVPS_DAL.ExpressPayReservationHandler.MasterVehicleDAL
        Dim ds As New DataSet
        Dim MasterVehicleDriverID As String = String.Empty
        Dim retVal As Boolean

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            For Each dr As DataRow In ds.Tables(0).Rows
                                Try


                                    If IsDBNull(dr("MasterVehicleDriverID")) = False Then
                                        MasterVehicleDriverID = dr("MasterVehicleDriverID")
                                    Else
                                        MasterVehicleDriverID = String.Empty
                                    End If

                                    m_log.Info(String.Format("{0} : {1}", "MasterVehicleDriverID", MasterVehicleDriverID))

                                    If Not String.IsNullOrEmpty(MasterVehicleDriverID) Then
                                        ' The delete sends 0 for both the vehicle and the driver
                                        ' identifiers, so MasterVehicleDriverID is the only row
                                        ' value handed to the DAL.
                                        If dal.AddUpdateOrDeleteMasterVehicleDriver(0, 0, MasterVehicleDriverID, Enums.Actions.DELETE, Nothing, 0, String.Empty, Nothing, Nothing, LotID) Then
                                            ' retVal is never set back to False inside the loop,
                                            ' so one successful row is enough for a True result.
                                            retVal = True
                                            m_log.Info("Success Deleting MasterVehicleDriverID.")
                                        Else
                                            m_log.Info("Error at AddUpdateOrDeleteMasterVehicleDriver. But probably that record already was deleted please check previous logs.")
                                        End If
                                    End If

                                Catch ex As Exception
                                    m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                Finally
                                    ' Cleared after each row so that a later row failing before
                                    ' its own read does not log the previous identifier.
                                    MasterVehicleDriverID = String.Empty
                                End Try
                            Next

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            ' Handles failures outside the row loop, such as reading the payload; the result then
            ' becomes False.
            retVal = False
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return retVal
    End Function

#Region "TP"

    ''' <summary>
    ''' Works like SyncData, saving each incoming table that the DAL lists, but also refreshes that
    ''' table's timestamp. It returns the list rows of the saved tables, with their new timestamps,
    ''' as a DataSetXML. The table names are requested with brackets here, and each returned row
    ''' must have TableName and TimeStamp columns. If anything throws, the DataSetXML created at
    ''' declaration is still returned, not Nothing. Its schema and XML are assigned only at the end
    ''' of the Try.
    ''' </summary>
    Public Function SyncDataMining(ByVal LocationNumber As String, ByVal XMLSchema As String, ByVal XML As String) As DataSetXML Implements ISyncService.SyncDataMining
        Dim dsOld As New DataSet
        Dim dsNew As New DataSet
        Dim dsXMLDataMining As New DataSetXML


        Dim lUpdatedTableNames As String = String.Empty
        ' Passed unchanged to RetrieveTable. The loop relies on the returned rows having TableName
        ' and TimeStamp columns.
        Dim lTablesName() As String = {"[Sync]", "TableName", "[TimeStamp]"}


        Dim dal As New SyncDAL
        Dim dt As New DataTable

        Try
            dsNew.ReadXmlSchema(New System.IO.StringReader(XMLSchema))
            dsNew.ReadXml(New System.IO.StringReader(XML))

            dt = dal.RetrieveTable(lTablesName, Nothing, Nothing)
            ' Clone copies the structure of the DAL table but none of its rows. dsOld therefore
            ' starts empty and ends up holding only the rows of tables that were actually saved.
            dsOld.Tables.Add(dt.Clone)

            For Each dr As DataRow In dt.Rows
                If dsNew.Tables.Contains(dr("TableName")) Then
                    dal.SaveTable(dr("TableName"), dsNew.Tables(dr("TableName")), Nothing, Nothing)
                    ' The value returned by UpdateTimeStamp is written into the DAL row before
                    ' ImportRow copies it, so the returned row carries the new timestamp. Editing
                    ' a field during the For Each is allowed because no row is added to or removed
                    ' from dt.
                    dr("TimeStamp") = dal.UpdateTimeStamp(dr("TableName"), Nothing, Nothing)
                    dsOld.Tables(0).ImportRow(dr)
                    lUpdatedTableNames = If(String.IsNullOrEmpty(lUpdatedTableNames), dr("TableName"), String.Format("{0},{1}", lUpdatedTableNames, dr("TableName")))
                End If
            Next

            ' Example: the list holds T1 and T2, and the upload contains only T2. dsOld ends with
            ' a single row, for T2, and this line logs "Updated tables : T2".
            m_log.Info(String.Format("{0} : {1}", "Updated tables", lUpdatedTableNames))

            dsXMLDataMining.XMLSchema = dsOld.GetXmlSchema
            dsXMLDataMining.XML = dsOld.GetXml
        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            dt = Nothing

        End Try

        Return dsXMLDataMining
    End Function

    ''' <summary>
    ''' Follows the UploadDrivers flow for Rate objects, writing through
    ''' MelbeLixDAL.AddUpdateOrDeleteRate with the location number in place of a lot. In this region
    ''' the action is chosen by a sync identifier rather than a master identifier. Rates whose call
    ''' throws are left out of the returned list.
    ''' </summary>
    Public Function UploadRatesTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Rate) Implements ISyncService.UploadRatesTP


        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lRate As New List(Of Rate)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            ' Exits taken before conversion return Nothing, as in the other typed upload methods.
            lRate = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lRate = ConnectionHelper.ConvertToList(Of Rate)(ds.Tables(0))

                            If lRate IsNot Nothing Then

                                If lRate.Count > 0 Then

                                    ' Uses an array copy because failing rates are removed from
                                    ' lRate inside the loop.
                                    For Each dr As Rate In lRate.ToArray()

                                        Try
                                            m_log.Info("Processing Rate!")
                                            m_log.Info(String.Format("{0} : {1}", "SyncRateID", dr.RateSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "RateID", dr.RateID))
                                            m_log.Info(String.Format("{0} : {1}", "RateDesc", dr.RateDesc))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))

                                            ' RateSyncID above zero means UPDATE; for example, 4
                                            ' updates while 0 inserts.
                                            If dr.RateSyncID > 0 Then
                                                dal.AddUpdateOrDeleteRate(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteRate")
                                            Else
                                                dal.AddUpdateOrDeleteRate(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteRate")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "RateSyncID", dr.RateSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' Only the failing rate is dropped; the loop continues
                                            ' with the remaining ones.
                                            lRate.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lrates.Count = 0")
                                End If

                            Else
                                m_log.Info("lrates Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            ' A parse or conversion failure ends up here. lRate is returned as Nothing if the
            ' failure came before conversion.
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lRate
    End Function
    ''' <summary>
    ''' Location counterpart of UploadDrivers. It uses the same Driver type, but the decision uses
    ''' DriverSyncID instead of MasterDriverID. The write goes to
    ''' MelbeLixDAL.AddUpdateOrDeleteDriver rather than the WithoutCC method of MasterDriversDAL. A
    ''' change to how Driver is mapped from rows affects both paths.
    ''' </summary>
    Public Function UploadDriversTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Driver) Implements ISyncService.UploadDriversTP

        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lDrivers As New List(Of Driver)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lDrivers = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lDrivers = ConnectionHelper.ConvertToList(Of Driver)(ds.Tables(0))

                            If lDrivers IsNot Nothing Then

                                If lDrivers.Count > 0 Then

                                    ' Uses an array copy because failing drivers are removed from
                                    ' lDrivers inside the loop.
                                    For Each dr As Driver In lDrivers.ToArray()

                                        Try
                                            m_log.Info("Processing Driver!")
                                            m_log.Info(String.Format("{0} : {1}", "DriverSyncID", dr.DriverSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "DriverID", dr.DriverID))
                                            m_log.Info(String.Format("{0} : {1}", "License", dr.License))
                                            m_log.Info(String.Format("{0} : {1}", "FirstName", dr.FirstName))
                                            m_log.Info(String.Format("{0} : {1}", "LastName", dr.LastName))
                                            m_log.Info(String.Format("{0} : {1}", "LotID", LocationNumber))


                                            ' DriverSyncID 9 updates; 0 or below inserts.
                                            If dr.DriverSyncID > 0 Then
                                                dal.AddUpdateOrDeleteDriver(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteDriver")
                                            Else
                                                dal.AddUpdateOrDeleteDriver(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteDriver")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "DriverSyncID", dr.DriverSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' The failing driver is logged and dropped, so the
                                            ' caller receives only the drivers that were written
                                            ' without an exception.
                                            lDrivers.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("ldrivers.Count = 0")
                                End If

                            Else
                                m_log.Info("ldrivers Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lDrivers
    End Function
    ''' <summary>
    ''' Posting upload through MelbeLixDAL.AddUpdateOrDeletePosting. PostingSyncID above zero
    ''' updates and anything else inserts. Postings whose call throws are dropped from the result.
    ''' Nothing is returned when there is nothing to process or when reading or conversion fails.
    ''' </summary>
    Public Function UploadPostingsTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Posting) Implements ISyncService.UploadPostingsTP

        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lPostings As New List(Of Posting)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lPostings = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lPostings = ConnectionHelper.ConvertToList(Of Posting)(ds.Tables(0))

                            If lPostings IsNot Nothing Then

                                If lPostings.Count > 0 Then

                                    ' Uses an array copy because the catch removes failing
                                    ' postings from lPostings.
                                    For Each dr As Posting In lPostings.ToArray()

                                        Try
                                            m_log.Info("Processing Driver!")
                                            m_log.Info(String.Format("{0} : {1}", "PostingSyncID", dr.PostingSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "PostingID", dr.PostingID))
                                            m_log.Info(String.Format("{0} : {1}", "TicketNumber", dr.TicketNumber))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))


                                            ' Example: PostingSyncID 15 sends UPDATE, while 0
                                            ' sends INSERT.
                                            If dr.PostingSyncID > 0 Then
                                                dal.AddUpdateOrDeletePosting(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteePosting")
                                            Else
                                                dal.AddUpdateOrDeletePosting(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteePosting")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "DriverSyncID", dr.PostingSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' Dropping the posting here is how the caller learns
                                            ' it was not saved.
                                            lPostings.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("ldrivers.Count = 0")
                                End If

                            Else
                                m_log.Info("ldrivers Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lPostings
    End Function
    ''' <summary>
    ''' Parking upload for TicketInformation objects. ParkingSyncID chooses UPDATE or INSERT through
    ''' MelbeLixDAL.AddUpdateOrDeleteParking. Tickets whose call throws are removed from the
    ''' returned list. Nothing is returned for an empty or unreadable payload.
    ''' </summary>
    Public Function UploadParkingsTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of TicketInformation) Implements ISyncService.UploadParkingsTP
        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lParkings As New List(Of TicketInformation)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lParkings = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lParkings = ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0))

                            If lParkings IsNot Nothing Then

                                If lParkings.Count > 0 Then

                                    ' Uses an array copy because failing tickets are removed from
                                    ' lParkings inside the loop.
                                    For Each dr As TicketInformation In lParkings.ToArray()

                                        Try
                                            m_log.Info("Processing Parking!")
                                            m_log.Info(String.Format("{0} : {1}", "ParkingSyncID", dr.ParkingSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "DriverID", dr.DriverID))
                                            m_log.Info(String.Format("{0} : {1}", "License", dr.License))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))


                                            ' ParkingSyncID above zero means UPDATE; zero or below
                                            ' means INSERT.
                                            If dr.ParkingSyncID > 0 Then
                                                dal.AddUpdateOrDeleteParking(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteParking")
                                            Else
                                                dal.AddUpdateOrDeleteParking(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteParking")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "ParkingSyncID", dr.ParkingSyncID))
                                            ' The separator is written only after a ticket was
                                            ' processed without an exception. In the log, a block
                                            ' without a closing separator therefore marks a failed
                                            ' ticket.
                                            m_log.Info("-----------------------------------")
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            lParkings.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("ldrivers.Count = 0")
                                End If

                            Else
                                m_log.Info("ldrivers Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lParkings
    End Function
    ''' <summary>
    ''' Vehicle upload for the location through MelbeLixDAL.AddUpdateOrDeleteVehicle. Unlike
    ''' UploadVehicles, it keys on VehicleSyncID instead of MasterVehicleID and takes no extra
    ''' Nothing argument. Vehicles whose call throws are removed from the returned list.
    ''' </summary>
    Public Function UploadVehiclesTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Vehicle) Implements ISyncService.UploadVehiclesTP

        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lVehicles As New List(Of Vehicle)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lVehicles = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lVehicles = ConnectionHelper.ConvertToList(Of Vehicle)(ds.Tables(0))

                            If lVehicles IsNot Nothing Then

                                If lVehicles.Count > 0 Then

                                    ' Uses an array copy because the catch removes failing
                                    ' vehicles from lVehicles.
                                    For Each dr As Vehicle In lVehicles.ToArray()

                                        Try
                                            m_log.Info("Processing Vehicle!")
                                            m_log.Info(String.Format("{0} : {1}", "VehicleID", dr.VehicleID))
                                            m_log.Info(String.Format("{0} : {1}", "VehicleSyncID", dr.VehicleSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "License", dr.License))
                                            m_log.Info(String.Format("{0} : {1}", "FirstName", dr.FirstName))
                                            m_log.Info(String.Format("{0} : {1}", "LastName", dr.LastName))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))


                                            ' Example: VehicleSyncID 22 updates, while 0 inserts.
                                            If dr.VehicleSyncID > 0 Then
                                                dal.AddUpdateOrDeleteVehicle(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteVehicle")
                                            Else
                                                dal.AddUpdateOrDeleteVehicle(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteVehicle")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "VehicleSyncID", dr.VehicleSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' Only the failing vehicle is removed; the loop
                                            ' continues.
                                            lVehicles.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lvehicles.Count = 0")
                                End If

                            Else
                                m_log.Info("lvehicles Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lVehicles
    End Function
    ''' <summary>
    ''' Guest type upload through MelbeLixDAL.AddUpdateOrDeleteGuestType. GuestTypeSyncID chooses
    ''' UPDATE or INSERT. Guest types whose call throws are dropped from the returned list. Nothing
    ''' is returned when the payload is missing, has no rows, or cannot be read or converted.
    ''' </summary>
    Public Function UploadGuestTypesTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of GuestType) Implements ISyncService.UploadGuestTypesTP

        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lGuestType As New List(Of GuestType)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lGuestType = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lGuestType = ConnectionHelper.ConvertToList(Of GuestType)(ds.Tables(0))

                            If lGuestType IsNot Nothing Then

                                If lGuestType.Count > 0 Then

                                    ' Uses an array copy because failing guest types are removed
                                    ' from lGuestType inside the loop.
                                    For Each dr As GuestType In lGuestType.ToArray()

                                        Try
                                            m_log.Info("Processing Vehicle!")
                                            m_log.Info(String.Format("{0} : {1}", "VehicleID", dr.GuestTypeID))
                                            m_log.Info(String.Format("{0} : {1}", "VehicleSyncID", dr.GuestTypeSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "DefaultRateID", dr.DefaultRateID))
                                            m_log.Info(String.Format("{0} : {1}", "LotID", LocationNumber))


                                            ' GuestTypeSyncID above zero means UPDATE; zero or
                                            ' below means INSERT.
                                            If dr.GuestTypeSyncID > 0 Then
                                                dal.AddUpdateOrDeleteGuestType(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteVehicle")
                                            Else
                                                dal.AddUpdateOrDeleteGuestType(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteVehicle")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "VehicleSyncID", dr.GuestTypeSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            lGuestType.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lGuestType.Count = 0")
                                End If

                            Else
                                m_log.Info("lGuestType Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lGuestType
    End Function

    ''' <summary>
    ''' Rating upload through MelbeLixDAL.AddUpdateOrDeleteRatings. RatingSyncID chooses the action,
    ''' although only RatingID, Rating and Comments are logged before the call; the sync identifier
    ''' is logged after it. Ratings whose call throws are removed from the returned list.
    ''' </summary>
    Public Function UploadRatingTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Rating) Implements ISyncService.UploadRatingTP
        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lRatings As New List(Of Rating)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lRatings = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lRatings = ConnectionHelper.ConvertToList(Of Rating)(ds.Tables(0))

                            If lRatings IsNot Nothing Then

                                If lRatings.Count > 0 Then

                                    ' Uses an array copy because the catch removes failing ratings
                                    ' from lRatings.
                                    For Each dr As Rating In lRatings.ToArray()

                                        Try
                                            m_log.Info("Processing Rating!")
                                            m_log.Info(String.Format("{0} : {1}", "RatingID", dr.RatingID))
                                            m_log.Info(String.Format("{0} : {1}", "Rating", dr.Rating))
                                            m_log.Info(String.Format("{0} : {1}", "Comments", dr.Comments))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))

                                            ' Example: RatingSyncID 3 updates, while 0 inserts.
                                            If dr.RatingSyncID > 0 Then
                                                dal.AddUpdateOrDeleteRatings(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteRate")
                                            Else
                                                dal.AddUpdateOrDeleteRatings(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteRate")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "RatingSyncID", dr.RatingSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            lRatings.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lrates.Count = 0")
                                End If

                            Else
                                m_log.Info("lrates Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lRatings
    End Function
    ''' <summary>
    ''' Employee upload through MelbeLixDAL.AddUpdateOrDeleteEmployees. EmployeeSyncID above zero
    ''' updates and anything else inserts. Employees whose call throws are dropped from the returned
    ''' list, and exits taken before conversion return Nothing.
    ''' </summary>
    Public Function UploadEmployeeTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Employee) Implements ISyncService.UploadEmployeeTP
        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lEmployee As New List(Of Employee)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lEmployee = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                If ds IsNot Nothing Then

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lEmployee = ConnectionHelper.ConvertToList(Of Employee)(ds.Tables(0))

                            If lEmployee IsNot Nothing Then

                                If lEmployee.Count > 0 Then

                                    ' Uses an array copy because failing employees are removed
                                    ' from lEmployee inside the loop.
                                    For Each dr As Employee In lEmployee.ToArray()

                                        Try
                                            m_log.Info("Processing Employee!")
                                            m_log.Info(String.Format("{0} : {1}", "EmployeeID", dr.EmployeeID))
                                            m_log.Info(String.Format("{0} : {1}", "Employee", dr.EmployeeNumber))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))

                                            ' EmployeeSyncID chooses the action, not EmployeeID:
                                            ' an employee with EmployeeSyncID 0 is inserted
                                            ' whatever its EmployeeID is.
                                            If dr.EmployeeSyncID > 0 Then
                                                dal.AddUpdateOrDeleteEmployees(dr, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.AddUpdateOrDeleteEmployee")
                                            Else
                                                dal.AddUpdateOrDeleteEmployees(dr, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.AddUpdateOrDeleteEmployee")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "EmployeeSyncID", dr.EmployeeSyncID))
                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            lEmployee.Remove(dr)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("lemployee.Count = 0")
                                End If

                            Else
                                m_log.Info("lemployee Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lEmployee
    End Function

    ''' <summary>
    ''' Mobile payment upload: rows are converted to MobilePaymentTransactionHandler objects and
    ''' written through MelbeLixDAL.AddUpdateOrDeleteMobilePaymentTransaction. TransactionSyncID
    ''' chooses UPDATE or INSERT. Transactions whose call throws are removed from the returned list.
    ''' Nothing is returned for an empty or unreadable payload.
    ''' </summary>
    Public Function UploadMobilePaymentTransTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of MobilePaymentTransactionHandler) Implements ISyncService.UploadMobilePaymentTransTP

        Dim dal As New CVPSnet.CVPS_DAL.MelbeLixHandler.MelbeLixDAL
        Dim lMobilePayTrans As New List(Of MobilePaymentTransactionHandler)
        Dim ds As New DataSet

        Try

            m_log.Info(String.Format("Entering inside {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            lMobilePayTrans = Nothing

            If dsXML IsNot Nothing Then

                ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
                m_log.Debug(String.Format("{0} : {1}", "XML", dsXML.XML))
                ds.ReadXml(New System.IO.StringReader(dsXML.XML))

                ' These two short markers bracket the null check, so the log shows how far the
                ' method got after parsing.
                m_log.Info(" Transaction  ")
                If ds IsNot Nothing Then
                    m_log.Info(" Trans")
                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            lMobilePayTrans = ConnectionHelper.ConvertToList(Of MobilePaymentTransactionHandler)(ds.Tables(0))

                            If lMobilePayTrans IsNot Nothing Then

                                If lMobilePayTrans.Count > 0 Then

                                    ' Uses an array copy because failing transactions are removed
                                    ' from lMobilePayTrans inside the loop.
                                    For Each mp As MobilePaymentTransactionHandler In lMobilePayTrans.ToArray()

                                        Try
                                            m_log.Info(" Transaction Processing ")
                                            m_log.Info(String.Format("{0} : {1}", "TransactionID", mp.TransactionID))
                                            m_log.Info(String.Format("{0} : {1}", "TransactionSyncID", mp.TransactionSyncID))
                                            m_log.Info(String.Format("{0} : {1}", "ParkingTransID", mp.ParkingTransID))
                                            m_log.Info(String.Format("{0} : {1}", "LocationNumber", LocationNumber))


                                            ' TransactionSyncID above zero means UPDATE; for
                                            ' example, 8 updates while 0 inserts.
                                            If mp.TransactionSyncID > 0 Then
                                                dal.AddUpdateOrDeleteMobilePaymentTransaction(mp, Enums.Actions.UPDATE, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Update DAL.addupdateordeletemobilepaymenttransaction")
                                            Else
                                                dal.AddUpdateOrDeleteMobilePaymentTransaction(mp, Enums.Actions.INSERT, "WCF_Service", 0, Nothing, Nothing, LocationNumber)
                                                m_log.Info("After Insert DAL.addupdateordeletemobilepaymenttransaction")
                                            End If

                                            m_log.Info(String.Format("{0} : {1}", "TransactionSyncID", mp.TransactionSyncID))

                                        Catch ex As Exception
                                            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                                            ' A failing transaction is logged and dropped, so the
                                            ' caller receives only the transactions whose DAL call
                                            ' completed.
                                            lMobilePayTrans.Remove(mp)
                                        End Try

                                    Next

                                Else
                                    m_log.Info("mobilepayment.Count = 0")
                                End If

                            Else
                                m_log.Info("mobilepayment Is Nothing")
                            End If

                        Else
                            m_log.Info("ds.Tables(0).Rows.Count = 0")
                        End If

                    Else
                        m_log.Info("ds.Tables.Count = 0")
                    End If

                Else
                    m_log.Info("ds is nothing")
                End If

            Else
                m_log.Info("dsXML is nothing")
            End If

        Catch ex As Exception
            ' Failures outside the loop, such as a parse or conversion error, are logged here.
            ' lMobilePayTrans is returned as Nothing if conversion had not yet run.
            m_log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        Finally
            dal = Nothing
            ds = Nothing
        End Try

        Return lMobilePayTrans
    End Function

#End Region

End Class
