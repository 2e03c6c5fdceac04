Imports GarveVio
Imports Newtonsoft.Json
Imports System.Security
Imports System.Web


Public Class Licensee
    ''' <summary>
    ''' Action names substituted into the X1X slot of restLicenseUrl by ContactLicenseServer; each
    ''' call sends exactly one of them.
    ''' </summary>
    Private Const action_activate_license As String = "activate_license"
    Private Const action_deactivate_license As String = "deactivate_license"
    Private Const action_check_license As String = "check_license"
    Private Const action_get_version As String = "get_version"

    ''' <summary>
    ''' JSON keys read from the server's flat string-to-string replies; lookups use these exact
    ''' strings, so a key renamed on either side makes the lookup miss or throw.
    ''' </summary>
    Private Const response_success As String = "success"
    Private Const response_license As String = "license"
    Private Const response_error As String = "error"
    Private Const response_item_name As String = "item_name"
    Private Const response_expires As String = "expires"
    Private Const response_payment_id As String = "payment_id"
    Private Const response_customer_name As String = "customer_name"
    Private Const response_customer_email As String = "customer_email"
    Private Const response_license_limit As String = "license_limit"
    Private Const response_site_count As String = "site_count"
    Private Const response_activations_left As String = "activations_left"

    ''' <summary>
    ''' Values compared against those keys; only "valid" under the license key counts as success,
    ''' and the error values missing, expired, no_activations_left and revoked each map to their own
    ''' result type in LoadLicense.
    ''' </summary>
    Private Const response_value_license_valid As String = "valid"
    Private Const response_value_license_expired As String = "expired"
    Private Const response_value_license_failed As String = "failed"
    Private Const response_value_license_invalid As String = "invalid"
    Private Const response_value_license_inactive As String = "site_inactive"
    Private Const response_value_license_deactivated As String = "deactivated"
    Private Const response_value_error_no_activations_left As String = "no_activations_left"
    Private Const response_value_error_expired As String = "expired"
    Private Const response_value_error_missing As String = "missing"
    Private Const response_value_error_revoked As String = "revoked"
    ''' <summary>
    ''' A reply carrying this error, like one carrying missing, is discarded in the candidate loops
    ''' so the next license type is tried instead of stopping the search.
    ''' </summary>
    Private Const response_value_item_name_mismatch As String = "item_name_mismatch"
    Private Const response_value_activations_left_unlimited As String = "unlimited"
    Private Const response_value_new_version As String = "new_version"

    ''' <summary>
    ''' Settings keys combine a license type with one of these suffixes, for example
    ''' "Pro_numOutputSlides"; LoadLicense recovers the type by taking the text before the first
    ''' underscore.
    ''' </summary>
    Private Const license_capability_suffix_numOutputSlides As String = "_numOutputSlides"
    Private Const license_capability_suffix_numTemplateSlides As String = "_numTemplateSlides"
    Private Const license_capability_suffix_runVBA As String = "_runVBA"

    ''' <summary>
    ''' Used only as a reachability probe: the response body is never read, and a WebException on it
    ''' is what yields NoInternetConnection.
    ''' </summary>
    Private Const restDateUrl As String = "https://vendor.example/SlideFab_date.php"
    Private Const restLicensesUrl As String = "https://vendor.example/SlideFab_licenses.php"
    Private Const SlideFabNewVersionUrl As String = "https://downloads.vendor.example/SlideFab2/Current/?.?/SlideFab%202%20Batch%20Installer.zip"
    Private Const SlideFabUrl As String = "https://vendor.example/"

    Private Const slydMkDomain As String = "vendor.example"
    ''' <summary>
    ''' X1X to X4X are placeholders that ContactLicenseServer replaces with the URL-encoded action,
    ''' item name, license key and local id.
    ''' </summary>
    Private Const restLicenseUrl As String = "https://vendor.example/?edd_action=X1X&item_name=X2X&license=X3X&url=X4X"
    ''' <summary>
    ''' Milliseconds, so the probes and the settings download give up after four seconds.
    ''' </summary>
    Private Const default_webrequest_timeout As Integer = 4000

    ''' <summary>
    ''' Shared across all callers; cleared by InvalidateSettings at the start of every load or
    ''' deactivation and again after a successful deactivation.
    ''' </summary>
    Private Shared Property Validated As Boolean = False
    ''' <summary>
    ''' Set True when a load ends on a connection failure or falls through without a usable answer;
    ''' the Valid, Expired and other error returns leave it unchanged.
    ''' </summary>
    Public Shared Property LoadLicenseCompleted As Boolean = False
    Public Shared Property ValidUntil As String


    Dim checkServerDateThread As Threading.Thread

    Private Sub License()

    End Sub

    ''' <summary>
    ''' Missing doubles as the outcome of a successful deactivation, so callers see a deactivated
    ''' machine the same way as one that has no key.
    ''' </summary>
    Public Enum LicenseActionResultType

        Valid = 0
        Expired = 1
        Failed = 2
        Invalid = 3
        Inactive = 4
        Deactivated = 5
        NoInternetConnection = 6
        NoActivationsLeft = 7
        Missing = 8
        Revoked = 9
    End Enum

    ''' <summary>
    ''' Pairs a result type with optional server text; the one-argument constructor leaves Message
    ''' as Nothing.
    ''' </summary>
    Public Class LicenseActionResult

        Public Property ResultType As LicenseActionResultType

        ''' <summary>
        ''' Holds server-provided text where there is some, such as the expires value passed with
        ''' Valid and Expired results.
        ''' </summary>
        Public Property Message As String

        'Creates the result with no message. Message might be user defined
        'If message is not specified as this response type, then a general message is displayed
        Public Sub New(r As LicenseActionResultType)
            ResultType = r
        End Sub

        Public Sub New(r As LicenseActionResultType, m As String)
            Me.New(r)
            'Message is from server, thus user defined
            Message = m
        End Sub
    End Class

    ''' <summary>
    ''' Probes connectivity first, then asks the server to deactivate the key for the given type and
    ''' the first MAC address. Only a success value that CBool reads as True counts; every other
    ''' answer, including no reply, ends in Failed.
    ''' </summary>
    Public Shared Function DeactivateLicense(LicenseKey As String, LicenseType As String, quiet As Boolean) As LicenseActionResult
        Dim web_request_cancelled As Boolean = False
        ' The date script is requested only to confirm that the server answers within the timeout.
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(restDateUrl)
        Dim response As Net.HttpWebResponse = Nothing
        ' Cleared before any network work, so a failed probe leaves the license marked as not
        ' validated.
        InvalidateSettings()

        Try
            request.Timeout = default_webrequest_timeout
            response = request.GetResponse()
        Catch ex As Net.WebException
            'This exception occured if there was no connection during the call
            Validated = Validated Or web_request_cancelled
            LoadLicenseCompleted = True
            Return New LicenseActionResult(LicenseActionResultType.NoInternetConnection)
        Finally
            'Clean up streaming, net connections and memory
            request.Abort()
            'Response starts a network connection to the server for downloading the page
            If Not IsNothing(response) Then response.Close()
        End Try

        ' The first MAC address is the machine id sent in the url parameter; LoadLicense makes the
        ' same choice, so activation and deactivation name the same machine.
        Dim macAddresses As List(Of String) = ComputerIDHelper.GetMacAddresses
        Dim resp As Dictionary(Of String, String) = Nothing

        ' Uses the caller's license type directly; unlike LoadLicense, no other types are tried.
        resp = ContactLicenseServer(action_deactivate_license, LicenseType, LicenseKey, macAddresses.First)
        If Not IsNothing(resp) Then
            ' missing or item_name_mismatch means the key is unknown for this type; nulling resp
            ' sends control to the Failed return below.
            If resp.Keys.Contains(response_error) Then
                If resp(response_error) = response_value_error_missing _
                    OrElse resp(response_error) = response_value_item_name_mismatch Then
                    resp = Nothing
                End If
            End If
        End If

        If Not IsNothing(resp) Then
            If resp.Keys.Contains(response_success) Then
                ' CBool converts strings such as "true" or "1"; a string it cannot convert throws
                ' InvalidCastException to the caller.
                If CBool(resp(response_success)) Then
                    'The license was successfully deactivated
                    Validated = False
                    InvalidateSettings()
                    Return New LicenseActionResult(LicenseActionResultType.Missing)
                End If
            End If
        End If
        Return New LicenseActionResult(LicenseActionResultType.Failed)

    End Function
    ''' <summary>
    ''' Resolves which license type the key belongs to and reports its state. After a connectivity
    ''' probe it downloads the signed list of license types, builds a candidate list with the
    ''' caller's type first, and activates the key against each candidate in turn until a reply
    ''' other than missing or item_name_mismatch arrives; that reply decides the result.
    ''' </summary>
    Public Shared Function LoadLicense(LicenseKey As String, licenseType As String) As LicenseActionResult

        Dim web_request_cancelled As Boolean = False

        Try
            ' Forces TLS 1.2 for all later requests in the process; any exception is swallowed so
            ' the check still goes ahead with the current settings.
            Net.ServicePointManager.Expect100Continue = True
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Catch ex As Exception

        End Try

        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(restDateUrl)
        Dim response As Net.HttpWebResponse = Nothing
        InvalidateSettings()

        ' In VB, comparing a String to Nothing with = is true for both null and empty, so either
        ' one returns Missing without any network call; Validated is already cleared by then.
        If LicenseKey = Nothing Then
            Return New LicenseActionResult(LicenseActionResultType.Missing)
        End If

        Try
            request.Timeout = default_webrequest_timeout
            Net.ServicePointManager.Expect100Continue = True
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            response = request.GetResponse()
        Catch ex As Net.WebException
            'This exception occured if there was no connection during the call
            Validated = Validated Or web_request_cancelled
            LoadLicenseCompleted = True
            Return New LicenseActionResult(LicenseActionResultType.NoInternetConnection)
        Finally
            'Clean up streaming, net connections and memory
            request.Abort()
            'Response starts a network connection to the server for downloading the page
            If Not IsNothing(response) Then response.Close()
        End Try

        'Retrieve the server date parameters here to know which license types exist
        Dim resp As Dictionary(Of String, String) = RetrieveLicenseTypeSettings()

        ' Nothing here means the settings could not be fetched or verified;
        ' RetrieveLicenseTypeSettings has already shown a message, and control falls through to
        ' the Invalid return.
        If Not IsNothing(resp) Then
            'This contains all license types that can be validated

            Dim licenseTypes As New ObjectModel.Collection(Of String)

            'First check the global license and if a global license is available use this one
            If Not IsNothing(licenseType) AndAlso licenseType.Length > 0 Then
                ' The caller's type goes first so an existing or global license is preferred over
                ' the types found in the settings.
                licenseTypes.Add(licenseType)
            End If

            'Build the list of other licenses 
            For Each k As String In resp.Keys
                'keys are in the form `Type_addin_numOutputSlides`, thus only the first part until "_" is needed
                Dim license_type_str As String = Split(k, "_")(0)
                ' Example: caller type "Basic" with keys Pro_numOutputSlides, Pro_runVBA and
                ' Basic_numTemplateSlides gives the candidates Basic then Pro; the Contains check
                ' drops repeats.
                If Not licenseTypes.Contains(license_type_str) Then
                    licenseTypes.Add(license_type_str)
                End If
            Next

            Validated = False
            If Not IsNothing(LicenseKey) AndAlso Not LicenseKey.Equals(Nothing) Then
                'Here the license key was obtained from the settings. Possibly this is an old license key

                Dim macAddresses As List(Of String) = ComputerIDHelper.GetMacAddresses
                Dim resp2 As Dictionary(Of String, String) = Nothing
                Dim e As IEnumerator(Of String) = licenseTypes.GetEnumerator
                ' Moves to the first candidate; the loop below ends when a reply survives the
                ' filtering or when Current yields Nothing after the last candidate, or at once if
                ' the list is empty.
                e.MoveNext()

                'Test all license types until a fitting one is found
                While IsNothing(resp2) AndAlso Not IsNothing(e.Current)
                    licenseType = e.Current

                    'First check if the license is active
                    resp2 = ContactLicenseServer(action_activate_license, licenseType, LicenseKey, macAddresses.First)

                    ' missing and item_name_mismatch mean the key does not belong to this
                    ' candidate, so the reply is dropped and the next type is tried; any other
                    ' reply, including expired or revoked, stops the search on this type.
                    If Not IsNothing(resp2) Then
                        If resp2.Keys.Contains(response_error) Then
                            If resp2(response_error) = response_value_error_missing _
                                OrElse resp2(response_error) = response_value_item_name_mismatch Then
                                resp2 = Nothing
                            End If
                        End If
                    End If

                    If resp2 Is Nothing Then
                        licenseType = Nothing
                    End If

                    e.MoveNext()
                End While

                ' If every candidate was dropped, resp2 is Nothing and control falls through to
                ' the Invalid return below.
                If Not IsNothing(resp2) Then
                    'Something was returned

                    If Not resp2.ContainsKey(response_success) Then
                        ' A reply without a success key is not treated as a license answer, so it
                        ' becomes Failed rather than being interpreted.
                        Return New LicenseActionResult(LicenseActionResultType.Failed)
                    End If

                    ' Only license = valid counts, and the expires text travels back as the result
                    ' message.
                    If resp2.ContainsKey(response_license) AndAlso resp2(response_license) = response_value_license_valid Then
                        'The license is successfully activated
                        Return New LicenseActionResult(LicenseActionResultType.Valid, resp2(response_expires))
                    Else
                        'Here the key was found by the server, but the specific license is not valid

                        licenseType = Nothing
                        ' The error value picks the result; Expired carries the expires text so
                        ' the caller can show when the license lapsed, and unknown errors become
                        ' Invalid.
                        Select Case resp2(response_error)
                            Case response_value_error_expired
                                Return New LicenseActionResult(LicenseActionResultType.Expired, resp2(response_expires))
                            Case response_value_error_no_activations_left
                                Return New LicenseActionResult(LicenseActionResultType.NoActivationsLeft)
                            Case response_value_error_missing
                                Return New LicenseActionResult(LicenseActionResultType.Missing)
                            Case response_value_error_revoked
                                Return New LicenseActionResult(LicenseActionResultType.Revoked)
                            Case Else
                                Return New LicenseActionResult(LicenseActionResultType.Invalid)
                        End Select
                    End If
                End If
            Else
                Return New LicenseActionResult(LicenseActionResultType.Missing)
            End If
        End If

        LoadLicenseCompleted = True
        'Here no result was returned by the server, or no valid license type was found

        Return New LicenseActionResult(LicenseActionResultType.Invalid)
    End Function

    ''' <summary>
    ''' Parses dates written month first with a two-digit month and day and a four-digit year,
    ''' whatever the user's culture; any other layout makes ParseExact throw FormatException.
    ''' </summary>
    Private Shared Function ParseDate(d As String) As Date
        Dim provider As Global.System.Globalization.CultureInfo = Global.System.Globalization.CultureInfo.InvariantCulture
        Dim format As String = "MM/dd/yyyy"
        Return Date.ParseExact(d, format, provider)
    End Function

    ''' <summary>
    ''' Downloads the license-type settings and returns them only if their signature checks out
    ''' against the certificate embedded in the resources. The outer JSON carries the settings as a
    ''' JSON string under licenses and its signature under licenses_signed; the inner string is
    ''' parsed only after SecurityHelper.verifyLicenseKey accepts it. Every other outcome returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function RetrieveLicenseTypeSettings() As Dictionary(Of String, String)

        Dim cert As New Global.System.Security.Cryptography.X509Certificates.X509Certificate2(My.Resources.certificate)
        Dim securityHelper As New SecurityHelper

        Dim response As Dictionary(Of String, String) = Nothing
        Dim str_response As String = WebRequestHelper.RestGet(restLicensesUrl, default_webrequest_timeout)
        If Not IsNothing(str_response) Then
            Try
                ' Malformed JSON is swallowed, leaving response as Nothing, which the user then
                ' sees as the connection message below.
                response = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(str_response)
            Catch ex As Exception

            End Try
        End If

        If Not IsNothing(response) Then
            ' An empty signature returns Nothing without any message.
            If response("licenses_signed").Length > 0 Then
                If Not securityHelper.verifyLicenseKey(cert, response("licenses_signed"), response("licenses")) Then
                    ' Invalid license
                    InvalidateSettings()
                    MsgBox("The license parameters retrieved are incorrect. Please contact support.")
                Else
                    Return JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(response("licenses"))
                End If
            End If
        Else
            InvalidateSettings()
            MsgBox("Unable to connect to https://vendor.example/ for retrieving license parameters." & vbCrLf & "Please make sure that internet access is available and try again." & vbCrLf & vbCrLf & "In the meantime SlideFab can be used in unregistered mode.")
        End If

        Return Nothing
    End Function

    Private Shared Sub InvalidateSettings()
        Validated = False
    End Sub

    ''' <summary>
    ''' Builds the GET url by substituting the placeholders in restLicenseUrl with URL-encoded
    ''' values, so no value can break the query string. A Nothing argument encodes to Nothing, and
    ''' String.Replace with Nothing deletes the placeholder, leaving an empty parameter such as
    ''' license=. The reply is parsed as a flat string dictionary; a parse failure is not caught
    ''' here and propagates to the caller.
    ''' </summary>
    Private Shared Function ContactLicenseServer(action As String, item_name As String, license As String, local_id As String) As Dictionary(Of String, String)

        Dim s As String = restLicenseUrl _
            .Replace("X1X", HttpUtility.UrlEncode(action)) _
            .Replace("X2X", HttpUtility.UrlEncode(item_name)) _
            .Replace("X3X", HttpUtility.UrlEncode(license)) _
            .Replace("X4X", HttpUtility.UrlEncode(local_id))

        Dim response As Dictionary(Of String, String) = Nothing
        Dim str_response As String = WebRequestHelper.RestGet(s, -1)
        If Not IsNothing(str_response) Then
            response = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(str_response)
        End If

        Return response
    End Function

    ''' <summary>
    ''' Returns the newest version string reported by the server, or Nothing. It repeats the
    ''' connectivity probe and candidate list of LoadLicense but sends get_version with no key or
    ''' machine id. quiet only suppresses the no-connection message; the settings download can still
    ''' show its own message boxes.
    ''' </summary>
    Public Shared Function RetrieveNewestVersion(LicenseType As String, Optional quiet As Boolean = False) As String
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(restDateUrl)
        Dim response As Net.HttpWebResponse = Nothing
        Dim version_string As String = Nothing

        Try
            request.Timeout = default_webrequest_timeout
            response = request.GetResponse()
        Catch ex As Net.WebException
            'This exception occured if there was no connection during the call

            If ((Not quiet)) Then
                MsgBox("There seems to be no internet connection. " & vbCrLf & "Consequently, the newest version number could not be retrieved." & vbCrLf & "Please try again as soon as internet is available")
            End If

            Return Nothing
        Finally
            'Clean up streaming, net connections and memory
            request.Abort()
            'Response starts a network connection to the server for downloading the page
            If Not IsNothing(response) Then response.Close()
        End Try

        'This contains all license types that can be validated
        Dim resp As Dictionary(Of String, String) = RetrieveLicenseTypeSettings()

        If Not IsNothing(resp) Then
            Dim licenseTypes As New ObjectModel.Collection(Of String)

            'First check the global license and if a global license is available use this one
            If Not IsNothing(LicenseType) AndAlso LicenseType.Length > 0 Then
                licenseTypes.Add(LicenseType)
            End If

            'Build the list of other licenses 
            For Each k As String In resp.Keys
                'keys are in the form `Type_addin_numOutputSlides`, thus only the first part until "_" is needed
                Dim license_type_str As String = Split(k, "_")(0)
                If Not licenseTypes.Contains(license_type_str) Then
                    licenseTypes.Add(license_type_str)
                End If
            Next

            Dim resp2 As Dictionary(Of String, String) = Nothing
            Dim e As IEnumerator(Of String) = licenseTypes.GetEnumerator
            e.MoveNext()

            'Test all license types until a fitting one is found
            While IsNothing(resp2) AndAlso Not IsNothing(e.Current)
                LicenseType = e.Current

                resp2 = ContactLicenseServer(action_get_version, LicenseType, Nothing, Nothing)

                If Not IsNothing(resp2) Then
                    ' Unlike the activation loop, any parsed reply ends the search, even one
                    ' carrying an error.
                    version_string = resp2(response_value_new_version)
                    Exit While
                End If


                e.MoveNext()
            End While

            ' Nothing when the candidates ran out without a reply.
            Return version_string
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Compares the server's version with the caller's major.minor and offers an update only when
    ''' it is newer. Example: server 2.5 against installed 2.3 has equal majors and 5 &gt; 3, so the
    ''' user is asked; 3.0 against 2.9 is newer on the major alone. Only the first two dot-separated
    ''' parts are read, so 2.5.1 compares as 2.5.
    ''' </summary>
    Public Shared Sub CheckIfUpdateRequired(LicenseType As String, currentMajor As Integer, currentMinor As Integer, Optional quiet As Boolean = False)
        Dim latest_version As String = RetrieveNewestVersion(LicenseType, quiet)
        Dim major As Integer
        Dim minor As Integer

        ' A null or empty version, or one without a dot, ends the method silently, even when quiet
        ' is False.
        If latest_version <> Nothing AndAlso latest_version.Contains(".") Then
            Dim version_split() As String = Split(latest_version, ".")
            ' A non-numeric part leaves major or minor at 0, which compares as an older version.
            If IsNumeric(version_split(0)) Then
                major = CInt(version_split(0))
            End If
            If IsNumeric(version_split(1)) Then
                minor = CInt(version_split(1))
            End If

            'check if version number more recent than current version
            If (major > currentMajor) OrElse (major = currentMajor AndAlso minor > currentMinor) Then
                If MsgBox("The newest version is " & latest_version & ". Currently version " & currentMajor & "." & currentMinor & " is installed." & vbCrLf & vbCrLf & "Would you like to update to the newest version?", vbYesNo, "SlideFab update available") = MsgBoxResult.Yes Then
                    Try
                        ' The update target is rebuilt from the parsed integers, so a reported
                        ' 2.05 is downloaded as 2.5; any exception escaping UpdateSlideFab is
                        ' swallowed here.
                        If UpdateSlideFab(major & "." & minor) Then
                            MsgBox("Please restart Excel (and also Powerpoint if it is running) to make the new version effective.")
                        End If
                    Catch ex As Exception

                    End Try
                End If
            ElseIf Not quiet Then
                MsgBox("The installed version is " & currentMajor & "." & currentMinor & ". There is no newer version available.", , "Newest SlideFab version already installed")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Downloads the release zip for the version into a uniquely named temp folder, extracts it and
    ''' replaces the folder the add-in runs from. With write access it swaps folders directly,
    ''' keeping a renamed backup that is restored if copying fails; without write access it mirrors
    ''' the files with robocopy behind an elevation prompt. The temp folder is removed on every
    ''' path, and the result is True only when one of these paths reports success.
    ''' </summary>
    Private Shared Function UpdateSlideFab(version As String) As Boolean
        Dim zip_name As String = "SlideFab 2 " & version & ".zip"
        Dim updaterPrefix As String = "SlideFab2_Update_ "
        ' A random suffix keeps concurrent or leftover update folders apart in the temp directory.
        Dim updaterFolderName As String = updaterPrefix & New Random().Next().ToString
        Dim updaterInstallSuccess As Boolean = False
        Dim updaterFolder As String = IO.Path.Combine(IO.Path.GetTempPath, updaterFolderName)
        Dim updaterSourceFolder As String = IO.Path.Combine(updaterFolder, "SlideFab")
        Dim updaterZipFile As String = IO.Path.Combine(updaterFolder, zip_name)

        ' The running add-in's base directory is the target; it ends with a separator, which the
        ' backup path and rename steps below account for.
        Dim destination As String = AppDomain.CurrentDomain.BaseDirectory
        Try
            ' create the directory and the file to save
            IO.Directory.CreateDirectory(updaterFolder)

            MsgBox("SlideFab will now try to download the most recent version. This might take a moment.", , "SlideFab Update")

            ' download the addin
            If My.Computer.Network.IsAvailable Then
                Try
                    ' The version fills the ?.? slot in the download url; a failed download is
                    ' only reported here, and the size check below catches it.
                    My.Computer.Network.DownloadFile(SlideFabNewVersionUrl.Replace("?.?", version), updaterZipFile)
                Catch ex As Exception
                    MsgBox("The download failed as the current version could not be found on the server.", , "SlideFab Update")
                End Try

                ' check whether this worked
                If IO.File.Exists(updaterZipFile) AndAlso New IO.FileInfo(updaterZipFile).Length > 2 ^ 16 Then
                    'unzip
                    IO.Compression.ZipFile.ExtractToDirectory(updaterZipFile, updaterSourceFolder)

                    'find the SlideFab 2 folder
                    Dim SlideFabSourceFolder As String = IO.Path.Combine(IO.Directory.GetDirectories(updaterSourceFolder).First, "SlideFab 2")
                    Dim backupFolder As String

                    ' The new files come from the fixed-name subfolder inside the archive's first
                    ' top-level folder. Write access is tested on the first file in destination,
                    ' and the result chooses between the in-process folder swap and the elevated
                    ' robocopy path.
                    If GarveVio.FileFunctions.WriteAccess(IO.Path.Combine(destination, IO.Directory.GetFiles(destination).First)) Then
                        ' The backup sits beside destination with _old appended. Example:
                        ' C:\Apps\Addin\ splits into C:, Apps, Addin and an empty part; dropping
                        ' the last two gives C:\Apps, and the trimmed last segment Addin gives
                        ' C:\Apps\Addin_old.
                        backupFolder = IO.Path.Combine(String.Join(IO.Path.DirectorySeparatorChar, Split(IO.Path.Combine(destination), IO.Path.DirectorySeparatorChar).Reverse.Skip(2).Reverse), Split(IO.Path.Combine(destination).TrimEnd(IO.Path.DirectorySeparatorChar), IO.Path.DirectorySeparatorChar).Last & "_old")
                        If IO.Directory.Exists(backupFolder) Then
                            ' A backup left by an earlier run would block the rename, so it is
                            ' deleted first.
                            IO.Directory.Delete(backupFolder, True)
                        End If

                        Try
                            ' RenameDirectory takes only the new name, not a path, hence the last
                            ' segment of backupFolder.
                            My.Computer.FileSystem.RenameDirectory(destination, (Split(backupFolder, IO.Path.DirectorySeparatorChar)).Last)
                            Try
                                Try
                                    My.Computer.FileSystem.CopyDirectory(SlideFabSourceFolder, destination, True)
                                    updaterInstallSuccess = True
                                Catch ex As Exception
                                    ' On a failed copy the partial destination is removed and the
                                    ' backup is renamed back, restoring the previous install.
                                    If IO.Directory.Exists(destination) Then
                                        IO.Directory.Delete(destination, True)
                                    End If
                                    My.Computer.FileSystem.RenameDirectory(backupFolder, (Split(destination.TrimEnd(IO.Path.DirectorySeparatorChar), IO.Path.DirectorySeparatorChar)).Last)
                                End Try
                            Finally
                                ' Runs after both success and rollback; after a rollback the
                                ' backup no longer exists, so the Exists check skips the delete.
                                If IO.Directory.Exists(backupFolder) Then
                                    IO.Directory.Delete(backupFolder, True)
                                End If
                            End Try
                        Catch ex As Exception
                            ' A failure of the rename, the restore or the backup delete ends here,
                            ' with updaterInstallSuccess True only if the copy had already
                            ' finished.
                            MsgBox("Could not create a backup copy of the existing folder. Update failed")
                        End Try

                    Else
                        MsgBox("Please note: A window will show up, asking for permissions to run Robocopy (which is the Windows built-in robust file copy tool). In order to update SlideFab, please confirm this dialogue and enter credentials if required.", , "SlideFab Update")

                        '2. use Robocopy
                        Dim p As New ProcessStartInfo
                        Dim s As New Process

                        With p
                            ' The runas verb only takes effect with UseShellExecute set, so both
                            ' are needed for the elevation prompt.
                            .UseShellExecute = True
                            .FileName = IO.Path.Combine(Environment.SystemDirectory, "robocopy.exe")
                            .Arguments = """" & SlideFabSourceFolder & """" & " " & """" & destination.TrimEnd(IO.Path.DirectorySeparatorChar) & """" & " /MIR"
                            'without /MIR, the folder will just be updated and files will not be deleted if they are not present any more in the new version
                            .WindowStyle = ProcessWindowStyle.Hidden
                            .Verb = "runas"
                        End With

                        Dim pro As Process = Process.Start(p)
                        ' Blocks until robocopy ends so its exit code can be read.
                        pro.WaitForExit()

                        Dim exitCode As Integer = pro.ExitCode
                        '0: no error / success
                        '1: no file copied, but success
                        '-2147467259: strange generic hidden error that still resulted in copy

                        Select Case exitCode
                            ' Robocopy reports 0 to 7 for runs without failures, and each is
                            ' treated as success here; 8 and above fall to Case Else.
                            Case 0
                                ' The files were copied successfully.
                                updaterInstallSuccess = True
                            Case 1
                                ' No errors occurred, and no copying was done.
                                ' The source and destination directory trees are  
                                ' completely synchronized.
                                ' This can only happen if the new version is the same as the current version
                                updaterInstallSuccess = True
                            Case 2 To 7
                                ' Files were copied and/or extra files were removed without failures.
                                updaterInstallSuccess = True
                            ' This code leaves success False, so no restart prompt follows, yet no
                            ' failure dialog is shown either.
                            Case -2147467259
                                ' A generic Robocopy error code. But still, in the initial version where this occured it successfully copied the add-in

                            Case Else
                                ' Any other code offers the download page in the browser; a
                                ' failure to launch it is ignored.
                                If MsgBox("There was a serious issue. Updated failed. Most likely the access priveleges were insufficient. Please update SlideFab using one of the installers." & vbCrLf & vbCrLf & "Would you like to download the newest version?" & vbCrLf & "(a browser window will be opened up)", vbYesNo, "SlideFab Update") = MsgBoxResult.Yes Then
                                    Try
                                        Process.Start("https://vendor.example/download/?utm_source=slidefab2&utm_medium=help")
                                    Catch ex As Exception

                                    End Try
                                End If
                        End Select

                    End If

                Else
                    MsgBox("The download failed as the current version could not be found on the server.", , "SlideFab Update")
                End If
            Else
                MsgBox("There seems to be no network available. Please connect and try again", , "SlideFab Update")
            End If

        Catch ex As Exception
            ' Errors not handled above, such as a failed extraction, are reported here, and the
            ' Finally block still cleans up.
            MsgBox("There was an error during the update process: " & ex.Message, 0, "SlideFab Update")
        Finally
            ' delete the temporary directory
            If IO.Directory.Exists(updaterFolder) Then
                Try
                    ' The recursive delete of the temp folder runs on every path, including early
                    ' failures; if it fails, that is only reported.
                    IO.Directory.Delete(updaterFolder, True)
                Catch ex As Exception
                    MsgBox("Temp directory: " & updaterFolder & " could not be deleted", 0, "SlideFab Update")
                End Try
            End If
        End Try

        Return updaterInstallSuccess

    End Function
End Class
