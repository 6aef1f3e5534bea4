Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Language of the program's windows and messages. SysLanguage is the language the system asks
''' for (byte Language_No of the "PLC" block, set by the HMI); CurrentLanguage is the one the
''' windows show. SyncLanguage, called by the main window's timer, raises FormLanguageChange when
''' they differ, and the windows re-apply their resources through SetLanguage.
''' </summary>
Public Module Language
    Public Enum LanguageEnum As Byte
        中文
        英文

    End Enum

    Public Event FormLanguageChange(OldLanguage As LanguageEnum, NewLanguage As LanguageEnum)

    Public Property CurrentLanguage As LanguageEnum = LanguageEnum.中文

    Public ReadOnly Property SysLanguage As LanguageEnum
        Get
            If PLC.SaveBase Is Nothing Then Return LanguageEnum.中文
            Return CType(PLC.SaveBase.ReadByte(SaveBase.Language_No), LanguageEnum)
        End Get
    End Property

    Public Sub SyncLanguage()
        Dim NewLanguage As LanguageEnum = SysLanguage
        If NewLanguage <> CurrentLanguage Then
            Dim OldLanguage As LanguageEnum = CurrentLanguage
            CurrentLanguage = NewLanguage
            RaiseEvent FormLanguageChange(OldLanguage, NewLanguage)
        End If
    End Sub

    ''' <summary>
    ''' Applies the form's resources of the system language to the form, all its controls, its menu
    ''' items and its tray icon.
    ''' </summary>
    Public Sub SetLanguage(f As Form)
        Dim Culture As CultureInfo = If(SysLanguage = LanguageEnum.英文, New CultureInfo("en"), New CultureInfo("zh-CN"))
        Dim Resources As New ComponentResourceManager(f.GetType())
        Resources.ApplyResources(f, "$this", Culture)
        ApplyControls(f.Controls, Resources, Culture)
        ' Menu items and the tray icon are components, not controls: they are the form's fields
        ' (WithEvents fields carry a leading "_"), named as their resources.
        For Each Field In f.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim c = Field.GetValue(f)
            If TypeOf c Is ToolStripItem OrElse TypeOf c Is NotifyIcon Then Resources.ApplyResources(c, Field.Name.TrimStart("_"c), Culture)
        Next
    End Sub

    Private Sub ApplyControls(Controls As Control.ControlCollection, Resources As ComponentResourceManager, Culture As CultureInfo)
        For Each c As Control In Controls
            Resources.ApplyResources(c, c.Name, Culture)
            ApplyControls(c.Controls, Resources, Culture)
        Next
    End Sub
End Module
