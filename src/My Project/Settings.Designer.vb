Namespace My
	''' <summary>
	''' The application settings, written by hand: the upload server's URL and the FC database.
	''' </summary>
	Friend NotInheritable Class MySettings
		Inherits ApplicationSettingsBase

		Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

		<ApplicationScopedSetting(), DefaultSettingValue("http://localhost:5080/")>
		Public ReadOnly Property FcTmgServerUrl As String
			Get
				Return CStr(Me("FcTmgServerUrl"))
			End Get
		End Property

		<ApplicationScopedSetting(), DefaultSettingValue("Data Source=FcDb.sqlite")>
		Public ReadOnly Property FcDbConnectionString As String
			Get
				Return CStr(Me("FcDbConnectionString"))
			End Get
		End Property
	End Class

	Friend Module MySettingsProperty
		Friend ReadOnly Property Settings As MySettings
			Get
				Return MySettings.Default
			End Get
		End Property
	End Module
End Namespace
