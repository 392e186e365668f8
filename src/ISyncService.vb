Imports CVPSnet.CVPS_Objects

''' <summary>
''' Program.StartHost serves this contract over the binding from CreateBinding, whose unlimited
''' message size and reader quotas leave room for large DataSets sent as XML.
''' </summary>
<ServiceContract()>
Public Interface ISyncService

    <OperationContract()>
    Function SyncData(ByVal ClientID As String, ByVal XMLSchema As String, ByVal XML As String) As String

    <OperationContract()>
    Function RetrieveSubmittedValidations(ByVal ClientID As String) As List(Of SubmittedValidation)

    <OperationContract()>
    Function CompleteSubmittedValidation(ByVal SubmittedValidationID As String, ByVal EndResult As String) As Boolean

    <OperationContract()>
    Function RetrieveReservationsByLotID(ByVal LotID As String, ByVal EndResult As String) As DataSetXML

    <OperationContract()>
    Function UpdateReservationsWithSync(ByVal ReservationsID As Long, ByVal EndResult As String) As Boolean

    <OperationContract()>
    Function RetrieveCompanies(ByVal LotID As String) As DataSetXML

    <OperationContract()>
    Function UpdateCompanyWithLotID(ByVal CompanyID As Long, ByVal LotID As String) As Boolean

    <OperationContract()>
    Function RetrieveVehiclesAndDriversByLotID(ByVal LotID As String) As DataSetXML

    <OperationContract()>
    Function UpdateVehicleDriverWithSync(ByVal LotID As String, ByVal MasterDriverID As Long, ByVal MasterVehicleID As Long, ByVal MasterVehicleDriverID As String) As Boolean

    <OperationContract()>
    Function UpdateFrequentParkerActivityWithSync(ByVal LotID As String, ByVal MasterFrequentParkerActivityID As Long) As Boolean

    <OperationContract()>
    Function UploadDrivers(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of Driver)

    <OperationContract()>
    Function UploadVehicles(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of Vehicle)

    <OperationContract()>
    Function UploadVehiclesDrivers(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of String)

    <OperationContract()>
    Function UploadFrequentParkerActivities(ByVal LotID As String, ByVal dsXML As DataSetXML) As List(Of FrequentParkerActivity)

    <OperationContract()>
    Function DeleteVehiclesDrivers(ByVal LotID As String, ByVal dsXML As DataSetXML) As Boolean

    <OperationContract()>
    Function SyncDataMining(ByVal LocationNumber As String, ByVal XMLSchema As String, ByVal XML As String) As DataSetXML

    <OperationContract()>
    Function UploadRatesTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Rate)

    <OperationContract()>
    Function UploadDriversTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Driver)

    <OperationContract()>
    Function UploadPostingsTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Posting)

    <OperationContract()>
    Function UploadParkingsTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of TicketInformation)

    <OperationContract()>
    Function UploadVehiclesTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Vehicle)

    <OperationContract()>
    Function UploadGuestTypesTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of GuestType)

    <OperationContract()>
    Function UploadRatingTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Rating)

    <OperationContract()>
    Function UploadEmployeeTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of Employee)

    <OperationContract()>
    Function UploadMobilePaymentTransTP(ByVal LocationNumber As String, ByVal dsXML As DataSetXML) As List(Of MobilePaymentTransactionHandler)

End Interface
