#Region "Imports"

Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Imports Microsoft.Win32

#End Region

''' <summary>
'''   Wraps a RegistrationKey to provide a much simpler interface
''' </summary>
Public NotInheritable Class LorrinixRegistration
	Private Shared m_Instance As New LorrinixRegistration()
	Public Shared ReadOnly Property Instance As LorrinixRegistration
		Get
			Return m_Instance
		End Get
	End Property

	Friend ReadOnly Property SecurityToken As String
		Get
			Return m_SecurityToken
		End Get
	End Property
	Private m_SecurityToken As String = String.Empty

	Friend ReadOnly Property Passkey As String
		Get
			Return m_Passkey
		End Get
	End Property
	Private m_Passkey As String = String.Empty

	''' <summary>
	'''   Decrypted value representing the type of registration
	''' </summary>
	Public ReadOnly Property Caption As Object
		Get
			Return m_Caption
		End Get
	End Property
	Private m_Caption As String = String.Empty
	''' <summary>
	'''   Encrypted application identifier
	''' </summary>
	Friend ReadOnly Property ApplicationId As String
		Get
			Return m_ApplicationId
		End Get
	End Property
	Private m_ApplicationId As String = String.Empty
	''' <summary>
	'''   Decrypted bit setting representing the edition options
	''' </summary>
	Public ReadOnly Property EditionOptions As Integer
		Get
			Return m_EditionOptions
		End Get
	End Property

	Private m_EditionOptions As Integer

	''' <summary>
	'''   Decrypted value indicating if the registration key expires or not
	''' </summary>
	Public ReadOnly Property IsTimeLimited As Boolean
		Get
			Return m_IsTimeLimited
		End Get
	End Property
	Private m_IsTimeLimited As Boolean = True
	''' <summary>
	'''   Number of days remaining in the registration's period
	''' </summary>
	Public ReadOnly Property DaysRemaining As Integer
		Get
			Return m_DaysRemaining
		End Get
	End Property
	Private m_DaysRemaining As Integer
	''' <summary>
	'''   Error message
	''' </summary>
	Public ReadOnly Property ErrorMessage As String
		Get
			Return m_ErrorMessage
		End Get
	End Property
	Private m_ErrorMessage As String = String.Empty

	''' <summary>
	'''   Used to build the unique settings file
	''' </summary>
	Friend ReadOnly Property SecurityCode As String
		Get
			Return m_SecurityCode
		End Get
	End Property
	Private m_SecurityCode As String = String.Empty

	''' <summary>
	'''   Guid associated with the current assembly
	''' </summary>
	Friend ReadOnly Property AssemblyGUID As String
		Get
			Return m_AssemblyGUID
		End Get
	End Property
	Private m_AssemblyGUID As String = String.Empty

	''' <summary>
	'''   Build the filepath of the licence file
	''' </summary>
	''' <returns>
	'''   The path to the licence file in the common application data folder
	''' </returns>
	Private Function GetLicenceFilePath() As String
		Dim licencePath = String.Empty

		Try
			Dim commFolder As New IO.DirectoryInfo(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Lorrinix"))
			If (Not commFolder.Exists) Then
				commFolder.Create()
			End If

			' Use the licence file guid as the file name with the licence file extension
			licencePath = IO.Path.Combine(commFolder.FullName, GetLicenceFileGuid() + ".lic")
		Catch
		End Try

		Return licencePath
	End Function

	Private m_LicenceFileId As String = String.Empty

	Private Sub New()
	End Sub


	''' <summary>
	'''   Checks whether the application is registered
	''' </summary>
	''' <returns>
	'''   True if the registration is valid
	'''   False if the registration is invalid or expired
	''' </returns>
	''' <remarks>
	'''   Decrypts the values of the registration details in the file
	'''   Sets the caption, e.g. - Registration Expired
	'''   Detects if time remains to calculate days
	''' </remarks>
	Public Function ApplicationIsRegistered() As Boolean
		m_ErrorMessage = String.Empty

		If (iai Is Nothing) Then
			iai = New LorrinixApplicationInfo(GetLicenceFilePath())
			iai.Load()
		End If

		For Each rd0 As RegistrationDetails In iai.RegistrationInfo
			If (rd0.ApplicationIdentifier.Equals(m_AssemblyGUID)) Then
				Dim expiryDate = New DateTime(rd0.ExpiryYear, rd0.ExpiryMonth, rd0.ExpiryDay)
				Dim utcDate = New DateTime(DateTime.UtcNow.Year, DateTime.UtcNow.Month, DateTime.UtcNow.Day)
				Dim ts = expiryDate.Subtract(utcDate)
				Dim daysLeft = ts.Days
				m_DaysRemaining = daysLeft

				m_EditionOptions = rd0.EditionOptions

				' Sanity check for when using bytedata - don't track the registrations
				If (Not isUsingByteData AndAlso Not rd0.SecurityCode.Equals(m_SecurityCode)) Then
					rd0.Type = RegistrationType.None
				End If

				Select Case rd0.Type
					Case RegistrationType.Full
						m_Caption = String.Empty
						m_IsTimeLimited = False
						m_DaysRemaining = 0
						Return True

					Case RegistrationType.Term
						If (daysLeft < 0) Then
							rd0.Type = RegistrationType.TermExpired
							iai.Save()

							m_Caption = " - Registration Expired"
							Return False
						Else
							m_Caption = String.Format(CultureInfo.InvariantCulture, "- {0} Day{1} Remaining", daysLeft, IIf(daysLeft = 1, "", "s"))
							Return True
						End If

					Case RegistrationType.TermExpired
						m_Caption = " - Registration Expired"
						Return False

					Case RegistrationType.Trial
						If (daysLeft < 0) Then
							rd0.Type = RegistrationType.TrialExpired
							iai.Save()

							m_Caption = " - Trial Expired"
							Return False
						Else
							m_Caption = String.Format(CultureInfo.InvariantCulture, "- {0} Day{1} Remaining", daysLeft, IIf(daysLeft = 1, "", "s"))
							Return True
						End If

					Case RegistrationType.TrialExpired
						m_Caption = "- Trial Expired"
						Return False

					Case RegistrationType.None
						m_Caption = "Registration Invalid"
						m_DaysRemaining = -1
						m_EditionOptions = 0
						Return False

					Case Else
						Return False
				End Select
			End If
		Next

		Dim newRegistration As RegistrationDetails
		Dim trialStillValid = False

		If (CheckRegistryKeyExists()) Then
			newRegistration = New RegistrationDetails(RegistrationType.TrialExpired, DateTime.UtcNow.Day, DateTime.UtcNow.Month, DateTime.UtcNow.Year, 0)

			m_Caption = "- Trial Expired"
			trialStillValid = False
		Else
			Dim trialExpiry = DateTime.UtcNow.AddDays(14)
			newRegistration = New RegistrationDetails(RegistrationType.Trial, trialExpiry.Day, trialExpiry.Month, trialExpiry.Year, 0)

			m_Caption = "- Trial 14 Days Remaining"
			trialStillValid = True
		End If

		iai.RegistrationInfo.Add(newRegistration)
		Try
			iai.Save()
			Return trialStillValid
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	'''   Applies a registration key
	''' </summary>
	''' <param name = "serial"></param>
	Public Function SetRegistrationKey(ByVal serial As String) As Boolean
		m_ErrorMessage = String.Empty
		Dim rk = New RegistrationKey(m_ApplicationId, serial)
		If (rk Is Nothing) Then
			m_ErrorMessage = "Unable to create registration key"
			Return False
		End If

		If (Not String.IsNullOrEmpty(rk.ErrorMessage)) Then
			m_ErrorMessage = rk.ErrorMessage
			Return False
		End If

		Try
			CheckRegistryKeyExists()

			iai = New LorrinixApplicationInfo(GetLicenceFilePath())
			iai.Load()

			Dim rd1 As RegistrationDetails
			Dim found As Boolean = False

			' Found an existing registration record
			For Each rd0 As RegistrationDetails In iai.RegistrationInfo
				If (rd0.ApplicationIdentifier.Equals(m_AssemblyGUID)) Then
					rd0.EditionOptions = rk.EditionOptions
					rd0.ExpiryDay = rk.UtcExpiryDay
					rd0.ExpiryMonth = rk.UtcExpiryMonth
					rd0.ExpiryYear = rk.UtcExpiryYear
					rd0.Type = rk.Type
					rd0.SecurityCode = m_SecurityCode
					rd0.ApplicationIdentifier = m_AssemblyGUID
					found = True
					Exit For
				End If
			Next

			' No existing record found so create it
			If Not found Then
				rd1 = New RegistrationDetails(rk.Type, rk.UtcExpiryDay, rk.UtcExpiryMonth, rk.UtcExpiryYear, rk.EditionOptions)
				iai.RegistrationInfo.Add(rd1)
			End If

			Try
				iai.Save()
				Return True
			Catch
				Return False
			End Try
		Catch e As Exception
			m_ErrorMessage = e.Message
			Return False
		End Try
	End Function

	Public Sub RegistrationSetup(ByVal securityToken As String, ByVal passkey As String, ByVal applicationId As String, ByVal licenceFileId As String)

		RegistrationSetup(securityToken, passkey, applicationId, licenceFileId, Nothing)
	End Sub

	Public Sub RegistrationSetup(ByVal securityToken As String, ByVal passkey As String, ByVal applicationId As String, ByVal licenceFileId As String, ByVal licenceByteData As Byte())
		m_SecurityToken = securityToken
		m_Passkey = passkey
		m_LicenceFileId = licenceFileId

		m_ApplicationId = applicationId
		m_SecurityCode = GetSecurityCode()
		m_AssemblyGUID = GetLicenceFileGuid()

		If (licenceByteData IsNot Nothing) Then
			Dim serializer As New XmlSerializer(GetType(LorrinixApplicationInfo))

			' Create the TextReader for deserialization
			Dim tr = Encoding.Default.GetString(licenceByteData)

			Dim reader = New XmlTextReader(New StringReader(tr))
			reader.XmlResolver = Nothing

			' Call Deserialize to construct the object.
			iai = CType(serializer.Deserialize(reader), LorrinixApplicationInfo)

			isUsingByteData = True
		End If
	End Sub

	''' <summary>
	'''   Create the the Lorrinix registry key if it doesn't exist
	''' </summary>
	''' <returns>
	'''   True key exists
	'''   False key had to be created
	''' </returns>
	Private Function CheckRegistryKeyExists() As Boolean
		Try
			Dim rkSoftware = Registry.CurrentUser.OpenSubKey("Software", True)
			If (rkSoftware Is Nothing) Then
				Return False
			End If

			Dim rkLorrinix = rkSoftware.OpenSubKey("Lorrinix", True)
			If (rkLorrinix Is Nothing) Then
				rkLorrinix = rkSoftware.CreateSubKey("Lorrinix", RegistryKeyPermissionCheck.ReadWriteSubTree)
			End If

			Dim subKey = String.Format(CultureInfo.InvariantCulture, "{{{0}}}", m_AssemblyGUID)

			Dim rkAssembly = rkLorrinix.OpenSubKey(subKey, True)
			If (rkAssembly Is Nothing) Then
				rkAssembly = rkLorrinix.CreateSubKey(subKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
				rkAssembly.SetValue("iai", 1, RegistryValueKind.String)

				Return False
			End If

			Return True
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	'''   Access the serial number of the currently installed baseboard
	''' </summary>
	''' <returns>
	'''   The serial number of the baseboard
	''' </returns>
	''' <remarks>
	'''   Depends on the Windows Management Instrumentation library
	''' </remarks>
	Private Shared Function GetSecurityCode() As String
		Dim serialNumber As String = String.Empty

		Try
			Using manClass As New ManagementClass("Win32_BaseBoard")
				For Each manObj As ManagementObject In manClass.GetInstances()
					If [String].IsNullOrEmpty(serialNumber) Then
						serialNumber = manObj.Properties("SerialNumber").Value.ToString()
						Exit For
					End If
				Next
			End Using
		Catch
			serialNumber = String.Empty
		End Try

		Return serialNumber
	End Function

	''' <summary>
	'''   Builds a GUID string from the licence file id
	''' </summary>
	''' <returns></returns>
	Private Function GetLicenceFileGuid() As String
		Dim filename = String.Empty

		Try
			Dim converter = New UTF8Encoding()
			' Parse the input (16-string)
			Dim bytesString = converter.GetBytes(m_LicenceFileId.Substring(0, 16))

			' Use the 16 bytes to build the Guid
			Dim licenceGuid = New Guid(bytesString)

			filename = licenceGuid.ToString()
		Catch
			filename = "unknownattribute"
		End Try

		Return filename
	End Function

	''' <summary>
	'''   Serialises a Registration class to XML
	''' </summary>
	''' <returns>
	'''   Byte array representing the serialized class
	''' </returns>
	Public Function GetBytes() As Byte()
		Dim xmlbytes As Byte() = Nothing
		Dim xmlString = String.Empty

		Try
			Dim sb As New StringBuilder()
			Dim sw = New StringWriterUtf8(sb)

			Dim xrs = New XmlWriterSettings()
			xrs.OmitXmlDeclaration = True
			xrs.Indent = True

			Using xw = XmlWriter.Create(sw, xrs)
				Dim serializer = New XmlSerializer(iai.[GetType]())

				serializer.Serialize(xw, iai)
			End Using

			' Get XML as String from StringWriter.
			xmlString = sb.ToString()

			' Convert the Xml to bytes
			If Not String.IsNullOrEmpty(xmlString) Then
				xmlbytes = Encoding.Default.GetBytes(xmlString)
			End If
		Catch e As Exception
			m_ErrorMessage = e.Message
		End Try

		Return xmlbytes
	End Function

	Private Class StringWriterUtf8
		Inherits StringWriter
		Public Sub New(ByVal sb As StringBuilder)
			MyBase.New(sb)
		End Sub

		Private utf8EncodingWithNoByteOrderMark As Encoding = New UTF8Encoding(False)

		' Override the default Encoding
		Public Overrides ReadOnly Property Encoding() As Encoding
			Get
				Return utf8EncodingWithNoByteOrderMark
			End Get
		End Property
	End Class

	Private iai As LorrinixApplicationInfo
	Private isUsingByteData As Boolean
End Class

<Serializable()> _
Public NotInheritable Class LorrinixApplicationInfo

#Region "Properties"

	<XmlElement(ElementName:="imaxo")> _
	Public ReadOnly Property RegistrationInfo As Collections.ObjectModel.Collection(Of RegistrationDetails)
		Get
			Return m_RegistrationInfo
		End Get
	End Property
	Private m_RegistrationInfo As New Collections.ObjectModel.Collection(Of RegistrationDetails)

#End Region

#Region "Fields"

	''' <summary>
	'''   Full path to Settings file
	''' </summary>
	Private m_SettingsFileFullName As String = String.Empty

#End Region

#Region "Methods"

	''' <summary>
	'''   Prevent use of default constructor
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	'''   Overloaded ctor taking full settings file name
	''' </summary>
	''' <param name = "settingsFileFullName">
	'''   Full path and file of class to be saved or loaded
	''' </param>
	''' <remarks>
	'''   Must specify full path and file name
	'''   File is created if necessary
	''' </remarks>
	''' <exception cref = "ArgumentException">
	'''   Throws exception if file location or name not passed
	''' </exception>
	Public Sub New(ByVal settingsFileFullName As String)
		If Not [String].IsNullOrEmpty(settingsFileFullName) Then
			m_SettingsFileFullName = settingsFileFullName
		Else
			Throw New ArgumentException(My.Resources.Argument_FileNameEmpty)
		End If
	End Sub

	''' <summary>
	'''   Serializes class to the passed file
	''' </summary>
	Public Sub Save(ByVal alternateFile As String)
		Try
			Dim settings As New FileInfo(alternateFile)

			If Not settings.Exists AndAlso Not settings.Directory.Exists Then
				settings.Directory.Create()
			End If

			' Create a instance of the xml serializer
			Dim serializer As New XmlSerializer([GetType]())

			' Save the file to disk
			Using writer = New FileStream(settings.FullName, FileMode.Create)
				serializer.Serialize(writer, Me)
			End Using
		Catch
			Throw
		End Try
	End Sub

	''' <summary>
	'''   Serializes class to the settings file
	''' </summary>
	Public Sub Save()
		Save(m_SettingsFileFullName)
	End Sub

	''' <summary>
	'''   Deserialises class from file
	''' </summary>
	Public Sub Load()
		Try
			' Create setting via serializer
			Dim iai As New LorrinixApplicationInfo()
			Dim settings As New FileInfo(m_SettingsFileFullName)

			If settings.Exists Then
				Using rdr = New StreamReader(settings.FullName)
					Try
						Dim serializer = New XmlSerializer([GetType]())
						iai = DirectCast(serializer.Deserialize(rdr), LorrinixApplicationInfo)
					Catch ex As Exception
						' Failure ok - use defaults set by constructor
					End Try
				End Using
			End If

			With Me
				.m_RegistrationInfo = iai.m_RegistrationInfo
			End With
		Catch
			Throw
		End Try
	End Sub

#End Region

End Class

Public NotInheritable Class RegistrationDetails

#Region "Properties"

	<XmlAttribute("id")> _
	Public Property ApplicationIdentifier As String
		Get
			Return m_ApplicationIdentifier
		End Get
		Set(value As String)
			m_ApplicationIdentifier = value
		End Set
	End Property
	<XmlElement(ElementName:="nfmlu")> _
	Public Property AppIdEncrypted As String
		Get
			Return m_AppId
		End Get
		Set(value As String)
			m_AppId = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property AppId As String
		Get
			Return ICE.Decrypt(m_AppId, LorrinixRegistration.Instance.Passkey)
		End Get
		Set(value As String)
			AppIdEncrypted = ICE.Encrypt(value, LorrinixRegistration.Instance.Passkey)
		End Set
	End Property
	''' <summary>
	'''   Edition options
	''' </summary>
	<XmlElement(ElementName:="aubvx")> _
	Public Property EditionOptionsEncrypted As String
		Get
			Return m_EditionOptions
		End Get
		Set(value As String)
			m_EditionOptions = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property EditionOptions As Integer
		Get
			Return Convert.ToInt32(ICE.Decrypt(m_EditionOptions, LorrinixRegistration.Instance.Passkey), CultureInfo.InvariantCulture)
		End Get
		Set(value As Integer)
			EditionOptionsEncrypted = ICE.Encrypt(CStr(value), LorrinixRegistration.Instance.Passkey)
		End Set
	End Property
	<XmlElement(ElementName:="mtxhu")> _
	Public Property ExpiryDayEncrypted As String
		Get
			Return m_ExpiryDay
		End Get
		Set(value As String)
			m_ExpiryDay = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property ExpiryDay As Integer
		Get
			Return Convert.ToInt32(ICE.Decrypt(m_ExpiryDay, LorrinixRegistration.Instance.Passkey), CultureInfo.InvariantCulture)
		End Get
		Set(value As Integer)
			ExpiryDayEncrypted = ICE.Encrypt(CStr(value), LorrinixRegistration.Instance.Passkey)
		End Set
	End Property
	<XmlElement(ElementName:="zgdsz")> _
	Public Property ExpiryMonthEncrypted As String
		Get
			Return m_ExpiryMonth
		End Get
		Set(value As String)
			m_ExpiryMonth = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property ExpiryMonth As Integer
		Get
			Return Convert.ToInt32(ICE.Decrypt(m_ExpiryMonth, LorrinixRegistration.Instance.Passkey), CultureInfo.InvariantCulture)
		End Get
		Set(value As Integer)
			ExpiryMonthEncrypted = ICE.Encrypt(CStr(value), LorrinixRegistration.Instance.Passkey)
		End Set
	End Property
	<XmlElement(ElementName:="acimw")> _
	Public Property ExpiryYearEncrypted As String
		Get
			Return m_ExpiryYear
		End Get
		Set(value As String)
			m_ExpiryYear = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property ExpiryYear As Integer
		Get
			Return Convert.ToInt32(ICE.Decrypt(m_ExpiryYear, LorrinixRegistration.Instance.Passkey), CultureInfo.InvariantCulture)
		End Get
		Set(value As Integer)
			ExpiryYearEncrypted = ICE.Encrypt(CStr(value), LorrinixRegistration.Instance.Passkey)
		End Set
	End Property
	<XmlElement(ElementName:="oqkoa")> _
	Public Property TypeEncrypted As String
		Get
			Return m_Type
		End Get
		Set(value As String)
			m_Type = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property Type As RegistrationType
		Get
			Return CType(Convert.ToInt32(ICE.Decrypt(m_Type, LorrinixRegistration.Instance.Passkey), CultureInfo.InvariantCulture), RegistrationType)
		End Get
		Set(value As RegistrationType)
			TypeEncrypted = ICE.Encrypt(CStr(CInt(value)), LorrinixRegistration.Instance.Passkey)
		End Set
	End Property
	<XmlElement(ElementName:="jhebk")> _
	Public Property SecurityCodeEncrypted As String
		Get
			Return m_SecurityCode
		End Get
		Set(value As String)
			m_SecurityCode = value
		End Set
	End Property
	<XmlIgnore()> _
	Public Property SecurityCode As String
		Get
			Return ICE.Decrypt(m_SecurityCode, LorrinixRegistration.Instance.Passkey)
		End Get
		Set(value As String)
			SecurityCodeEncrypted = ICE.Encrypt(value, LorrinixRegistration.Instance.Passkey)
		End Set
	End Property

	Private WithEvents ICE As Encryption

	Private m_ApplicationIdentifier As String
	Private m_AppId As String
	Private m_EditionOptions As String
	Private m_ExpiryDay As String
	Private m_ExpiryMonth As String
	Private m_ExpiryYear As String
	Private m_Type As String
	Private m_SecurityCode As String

#End Region

#Region "Methods"

	Public Sub New()
		ICE = New Encryption(LorrinixRegistration.Instance.SecurityToken)
	End Sub

	Public Sub New(ByVal key As RegistrationKey)
		Me.New(key.Type, key.UtcExpiryDay, key.UtcExpiryMonth, key.UtcExpiryYear, key.EditionOptions)
	End Sub

	''' <summary>
	'''   Registers the default AppId
	''' </summary>
	''' <param name = "type"></param>
	''' <param name = "expiryDay"></param>
	''' <param name = "expiryMonth"></param>
	''' <param name = "expiryYear"></param>
	''' <param name = "editionOptions"></param>
	Public Sub New(ByVal type As RegistrationType, ByVal expiryDay As Integer, ByVal expiryMonth As Integer, ByVal expiryYear As Integer, ByVal editionOptions As Integer)
		If (ICE Is Nothing) Then
			ICE = New Encryption(LorrinixRegistration.Instance.SecurityToken)
		End If

		' Encrypt the AppId then store in the class
		Me.AppId = LorrinixRegistration.Instance.ApplicationId
		Me.Type = type
		Me.ExpiryDay = expiryDay
		Me.ExpiryMonth = expiryMonth
		Me.ExpiryYear = expiryYear
		Me.EditionOptions = editionOptions
		Me.SecurityCode = LorrinixRegistration.Instance.SecurityCode
		Me.ApplicationIdentifier = LorrinixRegistration.Instance.AssemblyGUID
	End Sub

#End Region

End Class

''' <summary>
'''   1) Breaks down a registration key into it's encrypted parts
'''   2) Decrypts the encrypted parts into their unencrypted values
''' </summary>
Public NotInheritable Class RegistrationKey

#Region "Properties"

	Friend ReadOnly Property Type As RegistrationType
		Get
			Return m_Type
		End Get
	End Property

	Friend ReadOnly Property UtcExpiryDay As Integer
		Get
			Return m_ExpiryDay
		End Get
	End Property

	Friend ReadOnly Property UtcExpiryMonth As Integer
		Get
			Return m_ExpiryMonth
		End Get
	End Property

	Friend ReadOnly Property UtcExpiryYear As Integer
		Get
			Return m_ExpiryYear
		End Get
	End Property

	''' <summary>
	'''   Edition options
	''' </summary>
	Friend ReadOnly Property EditionOptions As Integer
		Get
			Return m_EditionOptions
		End Get
	End Property

	Friend ReadOnly Property ErrorMessage As String
		Get
			Return m_ErrorMessage
		End Get
	End Property

#End Region

#Region "Fields"

	Private m_Type As RegistrationType
	Private m_ExpiryDay As Integer
	Private m_ExpiryMonth As Integer
	Private m_ExpiryYear As Integer
	Private m_EditionOptions As Integer

	Private m_Serial As String = String.Empty
	Private m_ErrorMessage As String = String.Empty

	Private ht As Hashtable

#End Region

#Region "Methods"

	Private Sub New()
	End Sub

	''' <summary>
	'''   Breaks the serial down into its parts
	''' </summary>
	Friend Sub New(ByVal appId As String, ByVal serial As String)
		Try
			m_ErrorMessage = String.Empty

			m_Serial = serial

			' 0 Create a hashlookup table to convert letters to numbers.

			ht = New Hashtable()
			ht.Add("M"c, "0"c)
			ht.Add("R"c, "1"c)
			ht.Add("G"c, "2"c)
			ht.Add("Q"c, "4"c)
			ht.Add("P"c, "6"c)
			ht.Add("H"c, "9"c)

			' 1a Convert the serial to a decimal based string of numbers
			' 1b Remove all the dashes

			Dim decimalBasedstring As New StringBuilder()
			For Each c As Char In m_Serial.ToCharArray()
				Dim newValue As String = CStr(ht(c))
				If (Not String.IsNullOrEmpty(newValue)) Then
					decimalBasedstring.Append(newValue)
				Else
					decimalBasedstring.Append(c)
				End If
			Next

			decimalBasedstring.Replace("-", "")

			Dim str = decimalBasedstring.ToString()

			str = str.Remove(17, 1)
			str = str.Remove(9, 1)
			str = str.Remove(5, 1)
			str = str.Remove(0, 1)

			Dim c1 = str.Substring(5, 1)
			Dim c2 = str.Substring(8, 1)
			Dim c3 = str.Substring(14, 1)

			str = str.Remove(14, 1)
			str = str.Remove(8, 1)
			str = str.Remove(5, 1)

			str = str.Insert(2, c1)
			str = str.Insert(6, c3)
			str = str.Insert(12, c2)

			' 2 App.id
			' 3 Expiry Utc date
			' 4 Validation date
			' 5 Type
			' 6 Unique configuration options

			' will be from position 0 
			Dim appIdHex As String = str.Substring(0, 3)
			Dim expiryDateHex As String = str.Substring(3, 4)
			Dim validationDateHex As String = str.Substring(7, 4)
			Dim typeString As String = str.Substring(11, 1)
			Dim hexString As String = str.Substring(12, 4)

			' APP ID check
			' Set the application ID to check its hash with.

			Dim idToCheck As Integer
			For Each c As Char In appId.ToCharArray()
				idToCheck += Asc(c)
			Next

			Dim idHexToCheck = Convert.ToInt32(appIdHex, 16)
			If Not (idHexToCheck.Equals(idToCheck)) Then
				m_ErrorMessage = "Serial key is not for this product"
			End If

			' Expiry check
			Dim utcValidation As DateTime = DateTime.FromOADate(Convert.ToInt32(expiryDateHex, 16))
			If DateTime.UtcNow > utcValidation Then
				' Expiry date is prior to Date Utc Now
				' Registration is expired

				' Shouldn't throw an exception and fall over, just return a warning
				m_ErrorMessage = "Serial key has expired"
			End If

			Dim utcExpiry As DateTime = DateTime.FromOADate(Convert.ToInt32(validationDateHex, 16))
			m_ExpiryDay = utcExpiry.Day
			m_ExpiryMonth = utcExpiry.Month
			m_ExpiryYear = utcExpiry.Year

			m_Type = DirectCast(System.[Enum].Parse(GetType(RegistrationType), typeString), RegistrationType)

			m_EditionOptions = Convert.ToInt32(hexString, 16)
		Catch e As Exception
			m_ErrorMessage = e.Message
		Finally
			ht = Nothing
		End Try
	End Sub

	''' <summary>
	'''   Show registration contents
	''' </summary>
	Public Overrides Function ToString() As String
		Try
			Return String.Format(CultureInfo.InvariantCulture, "Registration key {0}; Type {1}; Edition options {2}; UTC Expiry date {3}-{4}-{5}; " & "Error message : {6}", m_Serial, m_Type.ToString(), m_EditionOptions, m_ExpiryYear, m_ExpiryMonth.ToString("00", _
				CultureInfo.InvariantCulture), m_ExpiryDay.ToString("00", CultureInfo.InvariantCulture), m_ErrorMessage)
		Catch e As Exception
			Return MyBase.ToString()
		End Try
	End Function

#End Region

End Class
