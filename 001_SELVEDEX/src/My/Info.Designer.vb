Option Strict On
Option Explicit On

Imports System.Reflection

Namespace My

    Namespace Application

        Public Class Info
            Private Shared ReadOnly asm As Global.System.Reflection.Assembly = Global.System.Reflection.Assembly.GetEntryAssembly()
            Private Shared ReadOnly asmName As Global.System.Reflection.AssemblyName = asm.GetName()
            Private Shared _AssemblyName As String = asmName.Name
            Private Shared _Title As String = asm.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
            Private Shared _Description As String = asm.GetCustomAttribute(Of AssemblyDescriptionAttribute)()?.Description
            Private Shared _CompanyName As String = asm.GetCustomAttribute(Of AssemblyCompanyAttribute)()?.Company
            Private Shared _ProductName As String = asm.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product
            Private Shared _Copyright As String = asm.GetCustomAttribute(Of AssemblyCopyrightAttribute)()?.Copyright
            Private Shared _Trademark As String = asm.GetCustomAttribute(Of AssemblyTrademarkAttribute)()?.Trademark
            Private Shared _Version As Global.System.Version = asmName.Version
            Private Shared _FileVersion As String = asm.GetCustomAttribute(Of AssemblyFileVersionAttribute)()?.Version
            Private Shared _Location As String = asm.Location
            Private Shared _DirectoryPath As String = Global.System.IO.Path.GetDirectoryName(asm.Location)

            Shared ReadOnly Property AssemblyName() As String
                Get
                    Return _AssemblyName
                End Get
            End Property

            Shared ReadOnly Property Title() As String
                Get
                    Return _Title
                End Get
            End Property

            Shared ReadOnly Property Description() As String
                Get
                    Return _Description
                End Get
            End Property

            Shared ReadOnly Property CompanyName() As String
                Get
                    Return _CompanyName
                End Get
            End Property

            Shared ReadOnly Property ProductName() As String
                Get
                    Return _ProductName
                End Get
            End Property

            Shared ReadOnly Property Copyright() As String
                Get
                    Return _Copyright
                End Get
            End Property

            Shared ReadOnly Property Trademark() As String
                Get
                    Return _Trademark
                End Get
            End Property

            Shared ReadOnly Property Version() As Global.System.Version
                Get
                    Return _Version
                End Get
            End Property

            Shared ReadOnly Property FileVersion() As String
                Get
                    Return _FileVersion
                End Get
            End Property

            Shared ReadOnly Property Location() As String
                Get
                    Return _Location
                End Get
            End Property

            Shared ReadOnly Property DirectoryPath() As String
                Get
                    Return _DirectoryPath
                End Get
            End Property
        End Class
    End Namespace
End Namespace
