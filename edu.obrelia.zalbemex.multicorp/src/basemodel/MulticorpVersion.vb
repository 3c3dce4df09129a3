Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util

Namespace basemodel

''' <summary>
''' This class provides a lot of version related methods and
''' constants. Simply change the values of constants in this
''' class, and you can plug-in all kinds of different versions
''' of mulicorp.
''' </summary>
<Serializable()>
Public Class MulticorpVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion


    ''' <summary>
    ''' The value starts with " in " so it can be appended directly after a message.
    ''' </summary>
    Public Shared Property folder As String = " in " + System.Reflection.Assembly.GetExecutingAssembly.Location

    Public Sub New()
        Name = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
    End Sub

    Private Shared mTitleName As String
    Private Shared mTitleSuffix As String
    Public Shared ReadOnly Property Title() As String
        Get
            ' Until configureModes runs, both fields are Nothing. The & operator treats Nothing as
            ' an empty string, so Title returns an empty string rather than throwing.
            Return mTitleName & mTitleSuffix
        End Get
    End Property

    Private Shared flowOnly As String = NameList.Application.Modules.FlowOnly
    Private Shared wwjip As String = NameList.Application.Modules.WaterWetting
    Private Shared tlcjip As String = NameList.Application.Modules.Topcorp
    Private Shared tlcOnly As String = NameList.Application.Modules.TopcorpOnly
    Private Shared supercorp As Object = NameList.Application.Modules.Supercorp
    Private Shared wellcorp As String = NameList.WELLCORP

    ''' <summary>
    ''' Only the name part of Title is set here. Call this before Title is read.
    ''' </summary>
    Public Shared Sub configureModes()
        mTitleName = NameList.Application.Modules.Freecorp
    End Sub

End Class

End Namespace
