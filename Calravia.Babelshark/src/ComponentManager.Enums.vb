' Declares the status codes that ComponentManager uses to report setup and lookup failures and the
' results of loading a filter.
Option Strict On
Option Explicit On
Option Infer Off

#Region " Imports "

Imports System.Resources
Imports System.IO
Imports CalraVia.Core
Imports CalraVia.GUIMasterComponent

#End Region

Partial Public Class ComponentManager
    Inherits Global.CalraVia.GUIMasterComponent.GUIMasterComponent
    Implements Global.CalraVia.GUIMasterComponent.Interfaces.IManageProjectXml

#Region " Private Classes "

#Region " ENUM "

    ''' <summary>
    ''' Zero means success, 2 through 6 name a missing file or config block, and 7 through 9 name
    ''' the stage that failed.
    ''' </summary>
    Public Enum RetValueError
        Noerror = 0
        GenericError = 1

        ConfigFilePathNotFound = 1
        BabelSharkConfigFileNotFound = 2
        BabelSharkFilterFileNotFound = 3
        BabelSharkConvertFileNotFound = 4
        AppNameFilterNotFound = 5 ' config file block error
        AppNameConvertNotFound = 6 ' config file block error


        ErrorDuringInit = 7
        ErrorDuringSetCurrentContext = 8
        ErrorDuringDragPosition = 9

    End Enum

    ''' <summary>
    ''' Failure is the only negative value, and both positive values mean the filter is available.
    ''' </summary>
    Private Enum enResultLoadFilterbyCID_ID
        ErrorLoadFilter = -1
        FilterLoaded = 1
        FilterAlreadyLoaded = 2
    End Enum

#End Region

#End Region


End Class
