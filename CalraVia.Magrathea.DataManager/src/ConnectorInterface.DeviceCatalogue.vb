' Looks up a catalogue device, either by device code (optionally with a system id) or by system
' id, object model and optional brand and line, and returns an enum result with the device in a
' ByRef argument. Each public function returns enBusy while lcBusy is True and otherwise delegates
' to a private ACT counterpart. That counterpart checks lcLibInit and then builds a string-keyed
' filter dictionary for GetID_Device. The Detail variants take the first returned ID_DEVICE and
' try the device cache; on a miss they load the device through ActionRetriveCatalogDevice and
' append it to lcCacheCatalogDevice. The other variants build devices from the returned rows
' through GetCatalogueDeviceListFromStaticData, hand back the first one and never touch the cache.
' The NoGw variants add an extra NOT_IS_GATEWAY filter entry, and every ACT function here logs any
' exception and returns enGenericError.
#Region " Imports "

Imports CalraVia.Core.v3
Imports CyneVex


#End Region

#Region " ConnectorInterface "

Partial Public Class ConnectorInterface

#Region " Private Const "

#End Region

#Region " Private Member "

#End Region

#Region " Private Function "

	''' <summary>
	''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE modificato il 19/11/2013
	''' </summary>
	''' <param name="DeviceCode"></param>
	''' <param name="Id_system"></param>
	''' <param name="Device"></param>
	''' <param name="Unique"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function ACTRetriveDeviceCatalogueDetail(ByVal DeviceCode As String, ByVal Id_system As Integer, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

		' Looks up one device by DeviceCode and Id_system together; the Start marker is logged
		' before the init check, so even refused calls leave a trace in the log.
		Ins2Log("RetriveDeviceCatalogueDetail", "========= Start procedure =========")
		Try
			' The init check comes before any lookup, so while lcLibInit is False the caller gets
			' enLibNotInit and Device is left exactly as it was passed in.
			If lcLibInit = False Then
				Ins2Log("RetriveDeviceCatalogueDetail", "Lib not Init")
				Return enRetriveDeviceCatalogueDetail.enLibNotInit
			End If

			' The filter dictionary maps String to String, so the Integer values added below are
			' converted to text on Add; for example, Id_system 12 is stored as "12".
			Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
			Dim ds As DataSet = Nothing
			Dim TMPDevice As CatalogueBTDevice = Nothing
			Dim ID_Device As Integer
			Dim dr As List(Of DataRow) = Nothing

			dic.Add("DeviceCode", DeviceCode)
			dic.Add("Id_system", Id_system)
			Ins2Log("RetriveDeviceCatalogueDetail", String.Format("Find Id_Device with DeviceCode:{0} Id_system:{1}", DeviceCode, Id_system))
			' Only a True result continues. dr is Nothing until this call and the next step reads
			' its first row, so a True result with no rows throws on the index and ends in
			' enGenericError.
			If Me.GetID_Device(dic, dr, Unique) Then
				' Only the first matching row is used, even when several rows match; its ID_DEVICE
				' field is converted to Integer by the assignment.
				ID_Device = dr(0)("ID_DEVICE")

				' The cache is tried before the database; on a hit the device comes from
				' GetCatalogueDeviceFromCache and ActionRetriveCatalogDevice is not called.
				If Me.GetCatalogueDeviceFromCache(ID_Device, TMPDevice) Then
					' Il device č stato trovato in cache
					Ins2Log("RetriveDeviceCatalogueDetail", "Get ID_Device:" & ID_Device & " found in cache")
					Device = TMPDevice
					Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
					Return enRetriveDeviceCatalogueDetail.enNoError
				Else
					Ins2Log("RetriveDeviceCatalogueDetail", "Get DB Data for ID_Device:" & ID_Device)
					' The same dictionary is reused as the filter for the detail query, so it must
					' be cleared first; otherwise the DeviceCode and Id_system keys would be sent
					' to ActionRetriveCatalogDevice as well.
					dic.Clear()
					dic.Add("Id_Device", ID_Device)
					' ActionRetriveCatalogDevice fills Device directly, and only on success is
					' that same object appended to lcCacheCatalogDevice before enNoError is
					' returned.
					If Me.ActionRetriveCatalogDevice(dic, Device) Then
						' Lo aggiungo ai device
						lcCacheCatalogDevice.Add(Device)
						Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
						Return enRetriveDeviceCatalogueDetail.enNoError
					Else
						' Non trovato
						Ins2Log("RetriveDeviceCatalogueDetail", "No data")
						' An ID found by GetID_Device that then yields no detail is reported as
						' enNodata, the same code the caller gets when no ID matched at all.
						Return enRetriveDeviceCatalogueDetail.enNodata
					End If

				End If
			Else

				Ins2Log("RetriveDeviceCatalogueDetail", "No data")
				' Non trovato
				Return enRetriveDeviceCatalogueDetail.enNodata
			End If

		Catch ex As Exception
			' Any exception in the lookup, such as a failed index into dr or a failed conversion
			' of ID_DEVICE, is logged in full and mapped to enGenericError instead of propagating.
			Ins2Log("RetriveDeviceCatalogueDetail", ex.ToString)
			Return enRetriveDeviceCatalogueDetail.enGenericError
		End Try


	End Function
	''' <summary>
	''' Same cache-then-database flow as the DeviceCode form, but the filter is built from system,
	''' object model and the optional brand and line.
	''' </summary>
	Private Function ACTRetriveDeviceCatalogueDetail(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

		Ins2Log("RetriveDeviceCatalogueDetail", "========= Start procedure =========")
		Try
			If lcLibInit = False Then
				Ins2Log("RetriveDeviceCatalogueDetail", "Lib not Init")
				Return enRetriveDeviceCatalogueDetail.enLibNotInit
			End If

       ' Only the case where both values are 0 is rejected before any query. And evaluates both
       ' sides, so IdSystem 0 with Object_Model 7 still goes on to GetID_Device.
       If IdSystem = 0 And Object_Model = 0 Then
         Ins2Log("RetriveDeviceCatalogueDetail", "No data")
         Return enRetriveDeviceCatalogueDetail.enNodata
       End If

       Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
			Dim ds As DataSet = Nothing
			Dim TMPDevice As CatalogueBTDevice = Nothing
			Dim ID_Device As Integer
			Dim dr As List(Of DataRow) = Nothing

			' These key names are what GetID_Device receives, so they must be kept exactly as
			' written; they differ in spelling from the DeviceCode form's keys.
			dic.Add("ID_SYSTEM", IdSystem)
			dic.Add("OBJECT_MODEL", Object_Model)

			' Brand and line are added only when they have a value, so Nothing leaves the key out
			' entirely rather than sending an empty value; IdBrand 5 is stored as "5".
			If IdBrand.HasValue Then
				dic.Add("ID_BRAND", IdBrand)
			End If

			If IdLine.HasValue Then
				dic.Add("ID_LINE", IdLine)
			End If

			' String.Format renders a Nothing IdBrand or IdLine as an empty field, so the log then
			' shows Id_Brand: or Id_Line: with nothing after it.
			Ins2Log("RetriveDeviceCatalogueDetail", String.Format("Find Id_Device with IdSystem:{0} Object_Model:{1} Id_Brand:{2} Id_Line:{3}", IdSystem, Object_Model, IdBrand, IdLine))
			If Me.GetID_Device(dic, dr, Unique) Then
				ID_Device = dr(0)("ID_DEVICE")

				If Me.GetCatalogueDeviceFromCache(ID_Device, TMPDevice) Then
					' Il device č stato trovato in cache
					Ins2Log("RetriveDeviceCatalogueDetail", "Get ID_Device:" & ID_Device & " found in cache")
					Device = TMPDevice
					Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
					Return enRetriveDeviceCatalogueDetail.enNoError
				Else
					Ins2Log("RetriveDeviceCatalogueDetail", "Get DB Data for ID_Device:" & ID_Device)
					dic.Clear()
					dic.Add("Id_Device", ID_Device)
					' As in the DeviceCode form, a device loaded from the database is appended to
					' lcCacheCatalogDevice only when ActionRetriveCatalogDevice succeeds.
					If Me.ActionRetriveCatalogDevice(dic, Device) Then
						' Lo aggiungo ai device
						lcCacheCatalogDevice.Add(Device)
						Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
						Return enRetriveDeviceCatalogueDetail.enNoError
					Else
						' Non trovato
						Ins2Log("RetriveDeviceCatalogueDetail", "No data")
						Return enRetriveDeviceCatalogueDetail.enNodata
					End If

				End If
			Else

				Ins2Log("RetriveDeviceCatalogueDetail", "No data")
				' Non trovato
				Return enRetriveDeviceCatalogueDetail.enNodata
			End If

		Catch ex As Exception
			Ins2Log("RetriveDeviceCatalogueDetail", ex.ToString)
			Return enRetriveDeviceCatalogueDetail.enGenericError
		End Try


	End Function



   ''' <summary>
   ''' RetriveDeviceCatalogueDetailNoGW, Ho aggiunto la condizione NOT_IS_GATEWAY
   ''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE modificato il 19/11/2013
   ''' </summary>
   ''' <param name="IdSystem"></param>
   ''' <param name="Object_Model"></param>
   ''' <param name="IdBrand"></param>
   ''' <param name="IdLine"></param>
   ''' <param name="Device"></param>
   ''' <param name="Unique"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function ACTRetriveDeviceCatalogueDetailNoGW(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetailNoGw

     ' Gateway-excluding form of the system and object-model Detail lookup; apart from its log tag
     ' and return enum, it follows that function step by step.
     Ins2Log("RetriveDeviceCatalogueDetailNoGW", "========= Start procedure =========")
     Try
       If lcLibInit = False Then
         Ins2Log("RetriveDeviceCatalogueDetailNoGW", "Lib not Init")
         Return enRetriveDeviceCatalogueDetailNoGw.enLibNotInit
       End If

       If IdSystem = 0 And Object_Model = 0 Then
         Ins2Log("RetriveDeviceCatalogueDetailNoGW", "No data")
         Return enRetriveDeviceCatalogueDetailNoGw.enNodata
       End If

       Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
       Dim ds As DataSet = Nothing
       Dim TMPDevice As CatalogueBTDevice = Nothing
       Dim ID_Device As Integer
       Dim dr As List(Of DataRow) = Nothing

       ' The same four filter keys as the Detail lookup are built here. A NOT_IS_GATEWAY entry is
       ' added after them and stored as the text "True", because the dictionary holds strings.
       dic.Add("ID_SYSTEM", IdSystem)
       dic.Add("OBJECT_MODEL", Object_Model)

       If IdBrand.HasValue Then
         dic.Add("ID_BRAND", IdBrand)
       End If

       If IdLine.HasValue Then
         dic.Add("ID_LINE", IdLine)
       End If

       'NOT_IS_GATEWAY
       dic.Add("NOT_IS_GATEWAY", True)

       Ins2Log("RetriveDeviceCatalogueDetailNoGW", String.Format("Find Id_Device with IdSystem:{0} Object_Model:{1} Id_Brand:{2} Id_Line:{3}", IdSystem, Object_Model, IdBrand, IdLine))
       If Me.GetID_Device(dic, dr, Unique) Then
         ID_Device = dr(0)("ID_DEVICE")

         If Me.GetCatalogueDeviceFromCache(ID_Device, TMPDevice) Then
           ' Il device č stato trovato in cache
           Ins2Log("RetriveDeviceCatalogueDetailNoGW", "Get ID_Device:" & ID_Device & " found in cache")
           Device = TMPDevice
           Ins2Log("RetriveDeviceCatalogueDetailNoGW", "Procedure Ok")
           Return enRetriveDeviceCatalogueDetailNoGw.enNoError
         Else
           Ins2Log("RetriveDeviceCatalogueDetailNoGW", "Get DB Data for ID_Device:" & ID_Device)
           dic.Clear()
           dic.Add("Id_Device", ID_Device)
           ' A device loaded here goes into the same lcCacheCatalogDevice list used by the other
           ' Detail lookups.
           If Me.ActionRetriveCatalogDevice(dic, Device) Then
             ' Lo aggiungo ai device
             lcCacheCatalogDevice.Add(Device)
             Ins2Log("RetriveDeviceCatalogueDetailNoGW", "Procedure Ok")
             Return enRetriveDeviceCatalogueDetailNoGw.enNoError
           Else
             ' Non trovato
             Ins2Log("RetriveDeviceCatalogueDetailNoGW", "No data")
             Return enRetriveDeviceCatalogueDetailNoGw.enNodata
           End If

         End If
       Else

         Ins2Log("RetriveDeviceCatalogueDetailNoGW", "No data")
         ' Non trovato
         Return enRetriveDeviceCatalogueDetailNoGw.enNodata
       End If

     Catch ex As Exception
       Ins2Log("RetriveDeviceCatalogueDetailNoGW", ex.ToString)
       Return enRetriveDeviceCatalogueDetailNoGw.enGenericError
     End Try


   End Function
   ''' <summary>
   ''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE modificato il 19/11/2013
   ''' </summary>
   ''' <param name="DeviceCode"></param>
   ''' <param name="Device"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function ACTRetriveDeviceCatalogue(ByVal DeviceCode As String, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogue

	' Looks up by DeviceCode alone and, unlike the Detail functions, never reads or fills the
	' device cache; the rows from GetID_Device are turned into devices by
	' GetCatalogueDeviceListFromStaticData.
	Ins2Log("RetriveDeviceCatalogue", "========= Start procedure =========")
	Try
		If lcLibInit = False Then
			Ins2Log("RetriveDeviceCatalogueDetail", "Lib not Init")
			Return enRetriveDeviceCatalogue.enLibNotInit
		End If

		Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
		Dim ds As DataSet = Nothing
		Dim TMPDevice As CatalogueBTDevice = Nothing
		Dim ID_Device As Integer
     Dim dr As List(Of DataRow) = Nothing
     Dim listDevice As List(Of CatalogueBTDevice) = Nothing

		dic.Add("DeviceCode", DeviceCode)
		Ins2Log("RetriveDeviceCatalogue", "Find Id_Device with DeviceCode:" & DeviceCode)
		If Me.GetID_Device(dic, dr, Unique) Then

       ' All rows in dr are handed over, not only the first, with True as the third argument; the
       ' result is the first device in the built list, and any further ones are dropped.
       If Me.GetCatalogueDeviceListFromStaticData(dr, listDevice, True) Then
         ' A True result with an empty list still ends as enNodata, so Device is written only when
         ' at least one device was built.
         If listDevice.Count > 0 Then
           Device = listDevice(0)
           Return enRetriveDeviceCatalogue.enNoError
         Else
           ' Non trovato
           Ins2Log("RetriveDeviceCatalogue", "No data")
           Return enRetriveDeviceCatalogue.enNodata
         End If
       Else
         ' Non trovato
         Ins2Log("RetriveDeviceCatalogue", "No data")
         Return enRetriveDeviceCatalogue.enNodata
			End If
		Else
			Ins2Log("RetriveDeviceCatalogue", "No data")
			' Non trovato
			Return enRetriveDeviceCatalogue.enNodata
		End If


	Catch ex As Exception
		Ins2Log("RetriveDeviceCatalogue", ex.ToString)
		Return enRetriveDeviceCatalogue.enGenericError
	End Try


End Function
   ''' <summary>
   ''' Same as the DeviceCode-only lookup, with Id_system added to the filter under the same key the
   ''' DeviceCode Detail lookup uses.
   ''' </summary>
   Private Function ACTRetriveDeviceCatalogue(ByVal DeviceCode As String, ByVal Id_system As Integer, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogue

		Ins2Log("RetriveDeviceCatalogue", "========= Start procedure =========")
		Try
			If lcLibInit = False Then
				Ins2Log("RetriveDeviceCatalogueDetail", "Lib not Init")
				Return enRetriveDeviceCatalogue.enLibNotInit
			End If

			Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
			Dim ds As DataSet = Nothing
			Dim TMPDevice As CatalogueBTDevice = Nothing
			Dim ID_Device As Integer
			Dim dr As List(Of DataRow) = Nothing
       Dim listDevice As List(Of CatalogueBTDevice) = Nothing
       dic.Add("DeviceCode", DeviceCode)
       ' There is no zero check in this form, so Id_system 0 reaches GetID_Device as the text "0".
       dic.Add("Id_system", Id_system)
			Ins2Log("RetriveDeviceCatalogue", "Find Id_Device with DeviceCode:" & DeviceCode & " ID_System:" & Id_system)
			If Me.GetID_Device(dic, dr, Unique) Then

         If Me.GetCatalogueDeviceListFromStaticData(dr, listDevice, True) Then
           If listDevice.Count > 0 Then
             Device = listDevice(0)
             Return enRetriveDeviceCatalogue.enNoError
           Else
             ' Non trovato
             Ins2Log("RetriveDeviceCatalogue", "No data")
             Return enRetriveDeviceCatalogue.enNodata
           End If
         Else
           ' Non trovato
					Ins2Log("RetriveDeviceCatalogue", "No data")
					Return enRetriveDeviceCatalogue.enNodata
				End If
       Else
         Ins2Log("RetriveDeviceCatalogue", "No data")
         ' Non trovato
         Return enRetriveDeviceCatalogue.enNodata
       End If


     Catch ex As Exception
			Ins2Log("RetriveDeviceCatalogue", ex.ToString)
			Return enRetriveDeviceCatalogue.enGenericError
		End Try


	End Function
	''' <summary>
	''' Static-data counterpart of the system and object-model Detail lookup: same zero check and
	''' filter, then list building instead of the cache.
	''' </summary>
	Private Function ACTRetriveDeviceCatalogue(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogue

		Ins2Log("RetriveDeviceCatalogue", "========= Start procedure =========")
		Try
			If lcLibInit = False Then
				Ins2Log("RetriveDeviceCatalogue", "Lib not Init")
				Return enRetriveDeviceCatalogue.enLibNotInit
			End If

       ' Only IdSystem and Object_Model both at 0 stops the call here, giving enNodata without any
       ' query.
       If IdSystem = 0 And Object_Model = 0 Then
         Ins2Log("RetriveDeviceCatalogue", "No data")
         Return enRetriveDeviceCatalogue.enNodata
       End If

       Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
			Dim ds As DataSet = Nothing
			Dim TMPDevice As CatalogueBTDevice = Nothing
			Dim ID_Device As Integer
       Dim dr As List(Of DataRow) = Nothing
       Dim listDevice As List(Of CatalogueBTDevice) = Nothing
       dic.Add("ID_SYSTEM", IdSystem)
			dic.Add("OBJECT_MODEL", Object_Model)

			If IdBrand.HasValue Then
				dic.Add("ID_BRAND", IdBrand)
			End If

			If IdLine.HasValue Then
				dic.Add("ID_LINE", IdLine)
			End If

			Ins2Log("RetriveDeviceCatalogue", String.Format("Find Id_Device with IdSystem:{0} Object_Model:{1} Id_Brand:{2} Id_Line:{3}", IdSystem, Object_Model, IdBrand, IdLine))
			If Me.GetID_Device(dic, dr, Unique) Then
         ' dr is passed whole; when the filter matches several devices, only the first one built
         ' is returned in Device.
         If Me.GetCatalogueDeviceListFromStaticData(dr, listDevice, True) Then
           If listDevice.Count > 0 Then
             Device = listDevice(0)
             Return enRetriveDeviceCatalogue.enNoError
           Else
             ' Non trovato
             Ins2Log("RetriveDeviceCatalogue", "No data")
             Return enRetriveDeviceCatalogue.enNodata
           End If
         Else
           ' Non trovato
           Ins2Log("RetriveDeviceCatalogue", "No data")
					Return enRetriveDeviceCatalogue.enNodata
				End If
       Else
         Ins2Log("RetriveDeviceCatalogue", "No data")
         ' Non trovato
         Return enRetriveDeviceCatalogue.enNodata
       End If


     Catch ex As Exception
			Ins2Log("RetriveDeviceCatalogue", ex.ToString)
			Return enRetriveDeviceCatalogue.enGenericError
		End Try


	End Function
   ''' <summary>
   ''' RetriveDeviceCatalogueNoGw, Ho aggiunto la condizione NOT_IS_GATEWAY
   ''' </summary>
   ''' <param name="IdSystem"></param>
   ''' <param name="Object_Model"></param>
   ''' <param name="IdBrand"></param>
   ''' <param name="IdLine"></param>
   ''' <param name="Device"></param>
   ''' <param name="Unique"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function ACTRetriveDeviceCatalogueNoGw(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueNoGw

     ' Static-data lookup with the NOT_IS_GATEWAY entry; it matches the system and object-model
     ' ACTRetriveDeviceCatalogue except for that entry, the log tag and the enum type.
     Ins2Log("RetriveDeviceCatalogueNoGw", "========= Start procedure =========")
     Try
       If lcLibInit = False Then
         Ins2Log("RetriveDeviceCatalogueNoGw", "Lib not Init")
         Return enRetriveDeviceCatalogueNoGw.enLibNotInit
       End If

       If IdSystem = 0 And Object_Model = 0 Then
         Ins2Log("RetriveDeviceCatalogueNoGw", "No data")
         Return enRetriveDeviceCatalogueNoGw.enNodata
       End If

       Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
       Dim ds As DataSet = Nothing
       Dim TMPDevice As CatalogueBTDevice = Nothing
       Dim ID_Device As Integer
       Dim dr As List(Of DataRow) = Nothing
       Dim listDevice As List(Of CatalogueBTDevice) = Nothing
       dic.Add("ID_SYSTEM", IdSystem)
       dic.Add("OBJECT_MODEL", Object_Model)

       If IdBrand.HasValue Then
         dic.Add("ID_BRAND", IdBrand)
       End If

       If IdLine.HasValue Then
         dic.Add("ID_LINE", IdLine)
       End If

       'NOT_IS_GATEWAY
       dic.Add("NOT_IS_GATEWAY", True)


       Ins2Log("RetriveDeviceCatalogueNoGw", String.Format("Find Id_Device with IdSystem:{0} Object_Model:{1} Id_Brand:{2} Id_Line:{3}", IdSystem, Object_Model, IdBrand, IdLine))
       If Me.GetID_Device(dic, dr, Unique) Then
         ' As in the other static-data lookups, the cache is neither read nor filled, so each call
         ' repeats both the GetID_Device query and the list building.
         If Me.GetCatalogueDeviceListFromStaticData(dr, listDevice, True) Then
           If listDevice.Count > 0 Then
             Device = listDevice(0)
             Return enRetriveDeviceCatalogueNoGw.enNoError
           Else
             ' Non trovato
             Ins2Log("RetriveDeviceCatalogueNoGw", "No data")
             Return enRetriveDeviceCatalogueNoGw.enNodata
           End If
         Else
           ' Non trovato
           Ins2Log("RetriveDeviceCatalogueNoGw", "No data")
           Return enRetriveDeviceCatalogueNoGw.enNodata
         End If
       Else
         Ins2Log("RetriveDeviceCatalogueNoGw", "No data")
         ' Non trovato
         Return enRetriveDeviceCatalogueNoGw.enNodata
       End If


     Catch ex As Exception
       ' Exceptions from either helper or from the list access end here as enGenericError, so no
       ' exception leaves this function.
       Ins2Log("RetriveDeviceCatalogueNoGw", ex.ToString)
       Return enRetriveDeviceCatalogueNoGw.enGenericError
     End Try


   End Function


#End Region

#Region " Public Function "

#Region " RetriveDeviceCatalogueDetail "

#Region " RetriveDeviceCatalogueDetail "

	''' <summary>
	''' NOTA modificato il 19/11/2013
	''' RetriveDeviceCatalogueDetail Eliminato parametro ID_SYSTEM (INT) e sostituito con DeviceCode (stringa)
	''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE
	''' </summary>
	''' <param name="DeviceCode"></param>
	''' <param name="Id_system"></param>
	''' <param name="Device"></param>
	''' <param name="Unique"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RetriveDeviceCatalogueDetail(ByVal DeviceCode As String, ByVal Id_system As Integer, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

		' The public entry points only check lcBusy. While it is True they return enBusy without
		' calling the ACT function, so neither the init check nor any query runs; these wrappers
		' never set or clear lcBusy themselves.
		If lcBusy = True Then
			Return enRetriveDeviceCatalogueDetail.enBusy
		Else
			Return ACTRetriveDeviceCatalogueDetail(DeviceCode, Id_system, Device, Unique)
		End If

	End Function

	''' <summary>
	''' NOTA modificato il 19/11/2013 da string a Integer
	'''	 RetriveDeviceCatalogueDetail Eliminato parametro DeviceCode (stringa) e sostituito con ID_SYSTEM (Int) 
	''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE
	''' </summary>
	''' <param name="IdSystem"></param>
	''' <param name="Object_Model"></param>
	''' <param name="IdBrand"></param>
	''' <param name="IdLine"></param>
	''' <param name="Device"></param>
	''' <param name="Unique"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RetriveDeviceCatalogueDetail(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetail

		' Forwards every argument unchanged, including Nothing for IdBrand or IdLine, which the
		' ACT function then leaves out of the filter.
		If lcBusy = True Then
			Return enRetriveDeviceCatalogueDetail.enBusy
		Else
			Return ACTRetriveDeviceCatalogueDetail(IdSystem, Object_Model, IdBrand, IdLine, Device, Unique)
		End If

	End Function

#End Region

#Region " RetriveDeviceCatalogueDetailNoGw "

   ''' <summary>
   ''' RetriveDeviceCatalogueDetailNoGW, Ho aggiunto la condizione NOT_IS_GATEWAY
   ''' modificato il 19/11/2013
   ''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE
   ''' </summary>
   ''' <param name="IdSystem"></param>
   ''' <param name="Object_Model"></param>
   ''' <param name="IdBrand"></param>
   ''' <param name="IdLine"></param>
   ''' <param name="Device"></param>
   ''' <param name="Unique"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function RetriveDeviceCatalogueDetailNoGW(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueDetailNoGw

     ' Busy check for the gateway-excluding Detail lookup; its result type
     ' enRetriveDeviceCatalogueDetailNoGw is separate from the Detail enum, though both have
     ' enBusy.
     If lcBusy = True Then
       Return enRetriveDeviceCatalogueDetailNoGw.enBusy
     Else
       Return ACTRetriveDeviceCatalogueDetailNoGW(IdSystem, Object_Model, IdBrand, IdLine, Device, Unique)
     End If

   End Function
#End Region

#End Region

#Region " RetriveDeviceCatalogue "

#Region " RetriveDeviceCatalogue "

   ''' <summary>
   ''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE modificato il 19/11/2013
   ''' </summary>
   ''' <param name="DeviceCode"></param>
   ''' <param name="Device"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function RetriveDeviceCatalogue(ByVal DeviceCode As String, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogue

	' The DeviceCode-only lookup is refused with enBusy in the same way; when lcBusy is False the
	' ACT result is returned as is.
	If lcBusy = True Then
		Return enRetriveDeviceCatalogue.enBusy
	Else
		Return ACTRetriveDeviceCatalogue(DeviceCode, Device, Unique)
	End If

End Function

 Public Function RetriveDeviceCatalogue(ByVal DeviceCode As String, ByVal Id_system As Integer, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogue

' Busy check for the DeviceCode plus Id_system lookup; Device and Unique are passed ByRef straight
' through to the ACT function.
If lcBusy = True Then
	Return enRetriveDeviceCatalogue.enBusy
Else
	Return ACTRetriveDeviceCatalogue(DeviceCode, Id_system, Device, Unique)
End If

End Function

''' <summary>
''' NOTA 19/11/2013 da string a Integer
''' RetriveDeviceCatalogueDetail Eliminato parametro DeviceCode (stringa) e sostituito con ID_SYSTEM (Int) 
''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE
''' </summary>
''' <param name="IdSystem"></param>
''' <param name="Object_Model"></param>
''' <param name="IdBrand"></param>
''' <param name="IdLine"></param>
''' <param name="Device"></param>
''' <returns></returns>
''' <remarks></remarks>
Public Function RetriveDeviceCatalogue(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogue

	' Busy check for the system and object-model static-data lookup; Device keeps its incoming
	' value when enBusy is returned.
	If lcBusy = True Then
		Return enRetriveDeviceCatalogue.enBusy
	Else
		Return ACTRetriveDeviceCatalogue(IdSystem, Object_Model, IdBrand, IdLine, Device, Unique)
	End If

End Function

#End Region

#Region " RetriveDeviceCatalogueNoGw "

 ''' <summary>
 ''' RetriveDeviceCatalogueDetailNoGW, Ho aggiunto la condizione NOT_IS_GATEWAY
 ''' ID_SYSTEM, OBJECT_MODEL, ID_BRAND e ID_LINE modificato il 19/11/2013
 ''' </summary>
 ''' <param name="IdSystem"></param>
 ''' <param name="Object_Model"></param>
 ''' <param name="IdBrand"></param>
 ''' <param name="IdLine"></param>
 ''' <param name="Device"></param>
 ''' <param name="Unique"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Public Function RetriveDeviceCatalogueNoGw(ByVal IdSystem As Integer, ByVal Object_Model As Integer, ByVal IdBrand As Integer?, ByVal IdLine As Integer?, ByRef Device As CatalogueBTDevice, ByRef Unique As Boolean) As enRetriveDeviceCatalogueNoGw

   ' Busy check for the static-data lookup without gateways; only when lcBusy is False does
   ' ACTRetriveDeviceCatalogueNoGw add the NOT_IS_GATEWAY entry and query.
   If lcBusy = True Then
     Return enRetriveDeviceCatalogueNoGw.enBusy
   Else
     Return ACTRetriveDeviceCatalogueNoGw(IdSystem, Object_Model, IdBrand, IdLine, Device, Unique)
   End If

 End Function
#End Region

#End Region

#Region " RetriveDeviceCataloguePic "

 ''' <summary>
 ''' Picture lookup for one ID_Device with the same busy check; Pictures is passed ByRef to
 ''' ACTRetriveDeviceCataloguePic and is left untouched when the call is refused.
 ''' </summary>
 Public Function RetriveDeviceCataloguePic(ByVal ID_Device As Integer, ByRef Pictures As List(Of String)) As enRetriveDeviceCataloguePic

   If lcBusy = True Then
     Return enRetriveDeviceCataloguePic.enBusy
   Else
     Return ACTRetriveDeviceCataloguePic(ID_Device, Pictures)
   End If

 End Function

#End Region

#End Region

End Class

#End Region
