' Loads an XML control file and validates its EISApp root before exposing the selected module's
' settings. The constructor runs checks in a fixed order: the Version attribute, the optional
' PreProcess text, the optional RemoveAfter flag, and finally the Module attribute with its
' matching child element. It throws AbortWithMessageException with a title and icon at the first
' failure. RemoveAfter is read through YesNoBoolean, which accepts only Yes or No in any letter
' case. Once every check passes, the root element is handed to ParsedString.LoadVariablesFromXML.
' Derived classes can use the protected constructor and fields to build an instance without a
' file.
Imports System.Xml
Imports System.IO
Imports System.Windows.Forms
Imports System.Environment
Imports System.Linq.Enumerable
Imports System.Runtime.CompilerServices

Namespace velreRix.EISApp.ControlFile


    ''' <summary>
    ''' Only a holder for shared parsing functions; it is MustInherit and has no instance members.
    ''' </summary>
    Public MustInherit Class YesNoBoolean

#Region "Public Shared Methods"

        ''' <summary>
        ''' Returns whether value was recognised and puts the flag in result, comparing with the
        ''' current culture and ignoring case; e.g. "YES" gives True with result True, "no" gives
        ''' True with result False, and "Y" or Nothing gives False with result False.
        ''' </summary>
        Public Shared Function TryParse(
            ByVal value As String,
            ByRef result As Boolean) As Boolean

            ' Reset first, so result is False on every failure path, including Nothing.
            result = False

            If value Is Nothing Then
                Return False
            End If
            If value.Equals("Yes", StringComparison.CurrentCultureIgnoreCase) Then
                result = True
                Return True
            End If
            If value.Equals("No", StringComparison.CurrentCultureIgnoreCase) Then
                Return True
            End If
            Return False 'could not parse

        End Function

        ''' <summary>
        ''' Throwing counterpart of TryParse: any value it rejects, including Nothing or empty text,
        ''' raises FormatException.
        ''' </summary>
        Public Shared Function Parse(
            ByVal value As String) As Boolean

            Dim result As Boolean = False
            If Not TryParse(value, result) Then
                Throw New FormatException("Could not parse the specified ""value"" as a YesNoBoolean. Must be ""Yes"" or ""No"".")
            End If
            Return result

        End Function

#End Region

    End Class 'YesNoBoolean

    ''' <summary>
    ''' Public state is read-only; the protected fields hold the loaded document and parsed values
    ''' for derived classes.
    ''' </summary>
    Public Class Core

#Region "Public Constructors"

        ''' <summary>
        ''' Any load or validation failure throws before the instance is usable, and
        ''' XmlDocument.Load errors such as a missing file or malformed XML propagate unchanged.
        ''' ignorePreProcess only skips the Done check; the PreProcess text is still recorded.
        ''' </summary>
        Public Sub New(ByVal fileInfo As FileInfo, Optional ByVal ignorePreProcess As Boolean = False)
            If fileInfo Is Nothing Then
                Throw New ArgumentNullException("fileInfo")
            End If
            mDataFile = New XmlDocument()
            mDataFile.Load(fileInfo.FullName)
            ' The path is relative to the document node, so the root element must be named EISApp.
            Dim attr As XmlNode = mDataFile.SelectSingleNode("EISApp/@Version")
            If attr Is Nothing Then
                Throw New AbortWithMessageException("The provided control file does not specify the required ""Version"" attribute.",
                                                    "Missing Control Attribute",
                                                    MessageBoxIcon.Exclamation)
            End If
            ' Version must have exactly two dot-separated parts: "2.1" splits into "2" and "1",
            ' while "2" or "2.1.0" fails the count check.
            Dim pair() As String = attr.Value.Split(New Char() {"."c})
            If 2 <> pair.GetLength(0) Then
                Throw New AbortWithMessageException("The provided control file specifies an invalid ""Version"" attribute.",
                                                    "Invalid Control Attribute",
                                                    MessageBoxIcon.Exclamation)
            End If
            Dim majVer As UShort = 0
            Dim minVer As UShort = 0
            ' Each part must parse as UShort, so "2.x", "-1.0" or a part above 65535 is rejected
            ' here.
            If Not UShort.TryParse(pair(0), majVer) OrElse Not UShort.TryParse(pair(1), minVer) Then
                Throw New AbortWithMessageException("The provided control file specifies an invalid ""Version"" attribute.",
                                                    "Invalid Control Attribute",
                                                    MessageBoxIcon.Exclamation)
            End If
            ' Only the supported major version with a minor up to the supported one is accepted, so
            ' "2.2" and "3.0" are rejected.
            If SCHEMA_VERSION_MAJOR <> majVer OrElse SCHEMA_VERSION_MINOR < minVer Then
                Throw New AbortWithMessageException("The schema version specified in the control file cannot be interpreted by this program.",
                                                    "Invalid Schema Version",
                                                    MessageBoxIcon.Exclamation)
            End If
            ' PreProcess is optional; an empty PreProcess element has no text node and is treated
            ' like an absent one.
            attr = mDataFile.SelectSingleNode("EISApp/PreProcess/text()")
            If Not attr Is Nothing Then
                ' The text is trimmed and compared ignoring case, so " done " counts as finished.
                If Not ignorePreProcess AndAlso Not attr.Value.Trim().Equals("Done", StringComparison.OrdinalIgnoreCase) Then
                    Throw New AbortWithMessageException("The provided control file requires pre-processing before this program can process it.",
                                                        "Pre-Processing Required",
                                                        MessageBoxIcon.Exclamation)
                End If
                ' Stored untrimmed, exactly as written in the file.
                mPreProcess = attr.Value
            End If
            ' RemoveAfter is optional and keeps its False default when absent.
            attr = mDataFile.SelectSingleNode("EISApp/@RemoveAfter")
            If Not attr Is Nothing Then
                ' The field is passed ByRef, so the parsed flag lands in it directly; on failure
                ' TryParse sets it to False just before the throw.
                If Not YesNoBoolean.TryParse(attr.Value, mRemoveAfter) Then
                    Throw New AbortWithMessageException(String.Format("The control file specified an invalid value for the RemoveAfter attribute.{0}{0}""{1}"" is not a valid value for RemoveAfter.",
                                                                      NewLine,
                                                                      attr.Value),
                                                        "Invalid Value",
                                                        MessageBoxIcon.Hand)
                End If
            End If
            ' Module is required and names the root's child element that holds this module's
            ' settings.
            attr = mDataFile.SelectSingleNode("EISApp/@Module")
            If attr Is Nothing Then
                Throw New AbortWithMessageException("The provided control file does not specify the required ""Module"" attribute.",
                                                    "Missing Control Attribute",
                                                    MessageBoxIcon.Exclamation)
            End If
            mModuleId = attr.Value
            ' The id is inserted into the path as written, e.g. Module="Report" selects the first
            ' EISApp/Report element.
            mModuleNode = mDataFile.SelectSingleNode(String.Format("EISApp/{0}", mModuleId))
            If mModuleNode Is Nothing Then
                Throw New AbortWithMessageException("The provided control file does not contain a module element for the module it specifies.",
                                                    "Missing Control Element",
                                                    MessageBoxIcon.Exclamation)
            End If
            ' Called last, so variables are loaded only from a file that passed every check above.
            ParsedString.LoadVariablesFromXML(mDataFile.SelectSingleNode("EISApp"))
        End Sub

        ''' <summary>
        ''' For derived types: sets only the module id, leaves every other field at its default and
        ''' performs no validation.
        ''' </summary>
        Protected Sub New(ByVal moduleId As String)
            mModuleId = moduleId
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property ModuleId() As String
            Get
                Return mModuleId
            End Get
        End Property

        Public ReadOnly Property PreProcess() As String
            Get
                Return mPreProcess
            End Get
        End Property

        Public ReadOnly Property RemoveAfter() As Boolean
            Get
                Return mRemoveAfter
            End Get
        End Property

#End Region

#Region "Private Member Data"

        ''' <summary>
        ''' Together with the minor below, 2.1 is the newest schema the constructor accepts.
        ''' </summary>
        Protected Const SCHEMA_VERSION_MAJOR As UShort = 2

        Protected Const SCHEMA_VERSION_MINOR As UShort = 1

        ''' <summary>
        ''' Kept after construction for derived classes; Nothing when the protected constructor was
        ''' used.
        ''' </summary>
        Protected mDataFile As XmlDocument = Nothing
        Protected mModuleId As String = Nothing
        ''' <summary>
        ''' The element named by Module; Nothing only for instances from the protected constructor.
        ''' </summary>
        Protected mModuleNode As XmlNode = Nothing
        ''' <summary>
        ''' Nothing when the file has no PreProcess text.
        ''' </summary>
        Protected mPreProcess As String = Nothing
        Protected mRemoveAfter As Boolean = False

#End Region

    End Class

End Namespace
