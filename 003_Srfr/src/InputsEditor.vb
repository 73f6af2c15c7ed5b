' Shows the inputs held by an SrfrAPI object in grids. Assigning SrfrAPI copies out its
' cross-section, infiltration, roughness, inflow and plat members. It fills three grids by
' reflecting over the properties of the first three, and binds the plat's first table directly to
' the variations grid. The font properties rebuild the font fields, but a grid picks up mCourier
' only when SrfrAPI is assigned, so font changes must come first to show. Resizing the form moves
' the variations grid's height by the same amount the form's height changed.
Imports System.Reflection

Public Class InputsEditor

    Public sInputsEditor As String = "SRFR Inputs Editor"

    Private mCrossSection As CrossSection
    Private mInfiltration As Infiltration
    Private mRoughness As Roughness
    Private mInflow As Inflow
    Private mPlat As Plat
    Private mCrossSectionTable As DataTable
    Private mInfiltrationTable As DataTable
    Private mRoughnessTable As DataTable
    Private mPlatTable As DataTable

    Private mInputsEditorHeight As Integer
    Private mVariationsHeight As Integer

#Region " SrfrAPI "
    Private mSrfr As SrfrAPI
    Public Property SrfrAPI() As SrfrAPI
        Get
            Return mSrfr
        End Get
        Set(ByVal Value As SrfrAPI)
            mSrfr = Value
            ' Assigning Nothing leaves the earlier fields and grids as they were.
            If Not mSrfr Is Nothing Then
                mCrossSection = mSrfr.CrossSection
                mInfiltration = mSrfr.Infiltration
                mRoughness = mSrfr.Roughness
                mInflow = mSrfr.Inflow
                mPlat = mSrfr.Plat

                'CrossSection
                CrossSectionLabel.Text = mCrossSection.ToString
                ' The table is passed ByVal, so the table LoadObjectGrid builds reaches the grid
                ' through its DataSource, not through this field.
                LoadObjectGrid(mCrossSection, mCrossSectionTable, CrossSectionGridView)

                'Infiltration
                InfiltrationLabel.Text = mInfiltration.ToString
                LoadObjectGrid(mInfiltration, mInfiltrationTable, InfiltrationGridView)

                'Roughness
                RoughnessLabel.Text = mRoughness.ToString
                LoadObjectGrid(mRoughness, mRoughnessTable, RoughnessGridView)

                'Variations
                mPlatTable = mPlat.Tables(0)
                VariationsLabel.Text = mPlat.ToString
                VariationsGridView.Font = mCourier
                VariationsGridView.DataSource = mPlatTable
                ' The columns come straight from the plat table's own columns, not from a fixed
                ' layout.
                VariationsGridView.AutoGenerateColumns = True
                VariationsGridView.AllowUserToAddRows = False
                VariationsGridView.AllowUserToDeleteRows = False
                VariationsGridView.AllowUserToOrderColumns = False
                VariationsGridView.AllowUserToResizeRows = False
                VariationsGridView.AllowUserToResizeColumns = False
                VariationsGridView.Refresh()

            End If
        End Set
    End Property
#End Region

#Region " Fonts "
    ''' <summary>
    ''' This reads the form's font family at construction, before any FontName is set.
    ''' </summary>
    Protected mFontName As String = Me.Font.FontFamily.Name
    Protected mFontSize As Single = 10.0
    Protected mFont As New Font(mFontName, mFontSize)
    Protected mBold As New Font(mFont, FontStyle.Bold)
    ''' <summary>
    ''' It starts one point below mFontSize; both setters rebuild it at full size, so after FontSize
    ''' = 12 it is 12, not 11.
    ''' </summary>
    Protected mCourier As New Font("Courier New", mFontSize - 1)
    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal Value As String)
            ' Grids already loaded keep their old font until SrfrAPI is assigned again.
            mFontName = Value
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property
    Public Property FontSize() As Single
        Get
            Return mFontSize
        End Get
        Set(ByVal Value As Single)
            mFontSize = Value
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Sets the caption from sInputsEditor, which is public and can be changed before this call.
    ''' </summary>
    Public Sub UpdateUI()
        Text = sInputsEditor
    End Sub

    ''' <summary>
    ''' Lists every instance property of propObj, public or not, as one string row of name, access
    ''' code, type name and value. It then binds the table to the grid and makes all four columns
    ''' read-only.
    ''' </summary>
    Private Sub LoadObjectGrid(ByVal propObj As Object, _
                               ByVal propTable As DataTable, _
                               ByVal propGridView As DataGridView)

        propTable = New DataTable(propObj.ToString)
        propTable.Columns.Add("Property", GetType(String))
        propTable.Columns.Add("Acc.", GetType(String))
        propTable.Columns.Add("Type", GetType(String))
        propTable.Columns.Add("Value", GetType(String))

        Dim propType As Type = propObj.GetType

        Dim propInfos As PropertyInfo() = propType.GetProperties( _
          BindingFlags.Instance Or _
          BindingFlags.Public Or _
          BindingFlags.NonPublic)

        Dim columnHeader As DataGridViewColumn
        Dim propRow As DataRow

        Dim propValue As Object
        Dim propString As Object
        Dim propName As String
        Dim propIsReadOnly As Boolean
        Dim propIsWriteOnly As Boolean
        Dim propIsReadWrite As Boolean
        Dim propDouble As Double
        Dim propSingle As Single
        Dim propInt As Integer
        Dim propEnum As [Enum]
        Dim propVarying As VaryByLocTime

        For Each propInfo As PropertyInfo In propInfos

            ' Case 1: the property has its own type
            '         (e.g. a list of VaryByLocTime)

            ' Case 2: the property is of a common type
            '   2A    double
            '   2B    single
            '   2C    integer
            '   2D    enumerator

            propRow = propTable.NewRow

            propName = propInfo.Name
            propRow("Property") = propName
            ' A property with only a getter gets "ro", one with only a setter gets "wo", and one
            ' with both gets "rw".
            propIsReadOnly = propInfo.CanRead And Not propInfo.CanWrite
            propIsWriteOnly = propInfo.CanWrite And Not propInfo.CanRead
            propIsReadWrite = Not (propIsReadOnly Or propIsWriteOnly)

            If propIsReadOnly Then
                propRow("Acc.") = "ro"
            ElseIf propIsWriteOnly Then
                propRow("Acc.") = "wo"
            Else
                propRow("Acc.") = "rw"
            End If

            ' Passing True also finds non-public getters, so private and friend properties get
            ' values too.
            Dim propGetMethod As System.Reflection.MethodInfo = _
                propInfo.GetGetMethod(True)

            Dim propSetMethod As System.Reflection.MethodInfo = _
                propInfo.GetSetMethod(True)

            Dim propParameters As System.Reflection.ParameterInfo() = _
                propInfo.GetIndexParameters()


            propString = Nothing

            propDouble = Nothing
            propSingle = Nothing
            propInt = Nothing
            propEnum = Nothing
            propVarying = Nothing

            ' A property with no getter adds no row, so "wo" never reaches the grid.
            If Not propGetMethod Is Nothing Then

                ' Any failure drops the property silently. For example, an indexed property throws
                ' because no index arguments are given, and a getter returning Nothing fails on
                ' ToString.
                Try

                    ' The getter runs twice for each property, once here and once through Invoke
                    ' below.
                    propValue = propInfo.GetValue(propObj, Nothing)
                    propString = propGetMethod.Invoke(propObj, Nothing)
                    propRow("Value") = propString.ToString

                    ' Types not listed here, such as Integer or String, still show their value but
                    ' leave Type empty.
                    If propString.GetType Is GetType(Double) Then
                        propDouble = propString
                        propRow("Type") = "Double"
                    ElseIf propString.GetType Is GetType(Single) Then
                        propSingle = propString
                        propRow("Type") = "Single"
                    ElseIf TypeOf propString Is System.Enum Then
                        ' An enum value too large for Integer throws here, and the catch then
                        ' drops the row.
                        propInt = propString
                        propRow("Type") = "Enum"
                    ElseIf propString.GetType Is GetType(VaryByLocTime) Then
                        propVarying = propString
                        propRow("Type") = "VaryByLocTime"
                    End If

                    ' The row is added only after every step above has succeeded.
                    propTable.Rows.Add(propRow)

                Catch ex As Exception
                End Try
            End If

        Next

        propGridView.DataSource = propTable
        propGridView.AllowUserToAddRows = False
        propGridView.AllowUserToDeleteRows = False
        propGridView.AllowUserToOrderColumns = False
        propGridView.AllowUserToResizeRows = False
        propGridView.AllowUserToResizeColumns = False
        propGridView.Font = mCourier

        ' These lookups rely on the grid auto-generating columns named after the table's columns.
        columnHeader = propGridView.Columns("Property")
        columnHeader.ReadOnly = True
        ' The four widths add up to 210 + 40 + 56 + 170 = 476 pixels.
        columnHeader.Width = 210
        columnHeader.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

        columnHeader = propGridView.Columns("Acc.")
        columnHeader.ReadOnly = True
        columnHeader.Width = 40
        columnHeader.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

        columnHeader = propGridView.Columns("Type")
        columnHeader.ReadOnly = True
        columnHeader.Width = 56
        columnHeader.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

        columnHeader = propGridView.Columns("Value")
        columnHeader.ReadOnly = True
        columnHeader.Width = 170
        columnHeader.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub

    Private Sub MyBase_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' A height of zero means the baseline was never taken, so the first resize records the
        ' form and grid heights. For example, with baselines 600 and 200, a form 700 high makes
        ' the grid 300 high.
        If mInputsEditorHeight = 0 Then
            mInputsEditorHeight = Me.Height
            mVariationsHeight = VariationsGridView.Height
        End If
        VariationsGridView.Height = mVariationsHeight + (Me.Height - mInputsEditorHeight)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' Closing goes through the form's normal Close path.
        Close()
    End Sub

End Class
