Option Strict Off
Option Explicit On
Module GET_CHANGE_IP1
	
    ''' <summary>
    ''' Returns True even when no adapter's first IP address equals sIPAddress, and the output
    ''' arguments are then left unchanged. Only the first address of each adapter is compared.
    ''' </summary>
    Public Function GetIPData(ByVal sIPAddress As String, ByRef sSubNetMask As String, ByRef sGateway As String, ByRef sMACAddress As String, ByRef ErrDesc As String) As Boolean
        On Error GoTo ErrHandler
        Dim objWMIService As Object
        Dim objItems As Object, objItem As Object
        Dim sQuery As String

        'Подключение к объекту WMI
        objWMIService = GetObject("winmgmts:\\.\root\cimv2")

        'Задание строки запроса
        sQuery = "SELECT * FROM win32_NetworkAdapterConfiguration WHERE IPEnabled = true"

        'Выполнение запроса
        objItems = objWMIService.execquery(sQuery)

        'Чтение возвращенных объектов
        For Each objItem In objItems

            'Поиск адаптера, у которого присвоен указанный IP-адрес
            If IsArray(objItem.IPaddress) Then
                If objItem.IPaddress(0) = sIPAddress Then

                    'Получение данных об адаптере
                    If IsArray(objItem.IPSubnet) Then sSubNetMask = objItem.IPSubnet(0)
                    ' A missing gateway array leaves sGateway as passed.
                    If IsArray(objItem.DefaultIPGateway) Then sGateway = objItem.DefaultIPGateway(0)
                    sMACAddress = objItem.MACAddress

                    Exit For

                End If
            End If

        Next

        'Успешное завершение функции
        GetIPData = True

        Exit Function

        'Обработка ошибки исполнения
ErrHandler:

        ' Keeps the low 16 bits, so a WMI error &H80041010 is shown as 4112.
        ErrDesc = "GetIPData - Error: " & str(Err.Number And &HFFFF) & " - " & Err.Description

    End Function

    Public Function ChangeIP(ByRef sOldIP As String, ByVal sNewIP As String, ByVal sSubNetMask As String, ByVal sGateway As String, ByRef RebootRequired As Boolean, ByRef ErrDesc As String) As Boolean

        On Error GoTo ErrHandler
        Dim objWMIService As Object
        Dim objItems As Object, objItem As Object
        Dim sQuery As String
        Dim aNewIP(0) As Object
        Dim aSubNet(0) As Object
        Dim aNewGateway(0) As Object
        Dim aGatewayMetric(0) As Object
        ' CmdOK stays -1 if no adapter matches or nothing needs changing, and the function then
        ' returns False.
        Dim CmdOK As Integer

        'Инициализация массивов
        aNewIP(0) = sNewIP
        aSubNet(0) = sSubNetMask
        aNewGateway(0) = sGateway
        aGatewayMetric(0) = 1

        'Задание возвращаемого объектом метода значения 
        CmdOK = -1

        'Подключение к объекту WMI
        objWMIService = GetObject("winmgmts:\\.\root\cimv2")

        'Задание строки запроса
        sQuery = "SELECT * FROM win32_NetworkAdapterConfiguration WHERE IPEnabled = true"

        'Выполнение запроса
        objItems = objWMIService.execquery(sQuery)

        'Чтение возвращенных объектов
        For Each objItem In objItems

            'Поиск адаптера, у которого должен быть изменен IP-адрес
            If IsArray(objItem.IPaddress) Then
                If objItem.IPaddress(0) = sOldIP Then

                    'Изменение IP-адреса и маски подсети
                    If sNewIP <> sOldIP Then
                        CmdOK = objItem.EnableStatic(aNewIP, aSubNet)
                        ' EnableStatic returns 0 on success without reboot, and updating sOldIP
                        ' (ByRef, so the caller sees the new address) lets the gateway step below
                        ' run. A return of 1 (reboot needed) skips that step.
                        If CmdOK = 0 Then sOldIP = sNewIP
                    End If

                    'Изменение шлюза
                    If (CmdOK = 0 Or sNewIP = sOldIP) Then
                        If IsArray(objItem.DefaultIPGateway) Then
                            ' Runs only when the adapter already has a gateway, it differs, and a
                            ' new one is given.
                            If objItem.DefaultIPGateway(0) <> sGateway And sGateway <> "" Then

                                objItem.SetGateways(aNewGateway, aGatewayMetric)
                                ' Success is reported whatever SetGateways returns.
                                CmdOK = 0

                            End If

                        End If

                    End If

                    Exit For

                End If
            End If

        Next

        'Анализ возвращаемого кода завершения 
        Select Case CmdOK

            'Изменение выполнено успешно
            Case 0
                ChangeIP = True
                Exit Function

            'Необходима перезагрузка системы
            Case 1
                ' RebootRequired is only ever set, never cleared, so the caller must start it as
                ' False.
                RebootRequired = True
                ChangeIP = True
                Exit Function

            'Произошла ошибка изменения
            Case Else
                Exit Function

        End Select

        Exit Function

        'Обработка ошибки исполнения
ErrHandler:

        ErrDesc = "ChangeIP - Error: " & str(Err.Number And &HFFFF) & " - " & Err.Description

    End Function
	
End Module
