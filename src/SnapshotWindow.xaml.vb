' Renders one graphic aspect into an off-screen canvas and saves it as a PNG plus an encrypted
' text description of the graphic. GetGraphic builds a file name from the object and aspect, asks
' HasChanged whether both saved files still match the aspect's modification time, and otherwise
' loads the element, computes a scale, writes the description file and hosts a
' GraphicsViewerControl on SnapshotCanvas. A zero-interval timer lets the dispatcher lay out the
' canvas before imageCaptureTimer_Tick runs CaptureXps. CaptureXps prints the canvas to an
' in-memory XPS package, and RenderToBitmap rasterizes its first page so the tick handler can
' write the PNG. The public isDone flag is raised on the paths where work on the current graphic
' ends, and Dispose releases the storage, viewer and adapter before closing the window.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Printing
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports AfwDynamicGraphics
Imports Afw.AspectObjects.Engineering
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports Abb.XA.ProcessGraphics.Design
Imports Abb.XA.ProcessGraphics.GDLSupport
Imports Abb.XA.ProcessGraphics.SystemAccess
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports Abb.XA.ProcessGraphics.Types
Imports ABB.xA.Core
Imports System.Windows.Media.Imaging
Imports Resources

Partial Public Class SnapshotWindow
	Implements IViewPanelHost
	Implements IDisposable

	' The captured snapshot image
	Dim capturedImage As BitmapSource

	''' <summary>
	''' Together with MinimumGraphicWidth this sets the smallest scaled width GetGraphic aims for
	''' (425 + 110 = 535). On its own, it is the width the scaled graphic must exceed before the
	''' From label is drawn.
	''' </summary>
	Private Const MinimumPelronoWidth As Integer = 425
	Private Const MinimumGraphicWidth As Integer = 110

	''' <summary>
	''' The window's content. GetGraphic clears it and places the viewer and the From label on it,
	''' and it is the panel CaptureXps prints. Dispose sets it to Nothing, so a disposed instance
	''' cannot run GetGraphic again.
	''' </summary>
	Friend SnapshotCanvas As New Canvas
	Private graphicHeight As Double
	Private graphicWidth As Double

	Private customViewName As String = String.Empty	 ' Stores the Custom View string for the given position in the navigator
	Private graphicsViewer As GraphicsViewerControl

	Private imageCaptureTimer As DispatcherTimer
	Private graphicElement As Element
	Private elementStorage As ElementStorage
	Private accessAdapter As SystemAccessAdapter
	Private afwAspect As IAfwAspect
	Private currentObject As ABBObject
	Private currentAspect As ABBAspect
	Private aspectRef As AfwAspectRef

	Private storedPassword As String
	Public isDone As Boolean

	Private elementReference As IElementInstanceReference
	Private genericElementId As IGenericElementId

	Private senderEmail As String
	Private infoFolder As String
	Private snapshotFolder As String
	Private settingsFolder As String
	''' <summary>
	''' Origin passed to Arrange in RenderToBitmap; GetGraphic sets these to 1400 and 0 before each
	''' capture.
	''' </summary>
	Private arrangeLeft As Double
	Private arrangeTop As Double
	''' <summary>
	''' scaleFactor first holds the display scale from the screen fit, then is multiplied by
	''' renderScale so that it ends equal to renderPrecision. renderScale is renderPrecision divided
	''' by the display scale, and it sets the bitmap's pixel size and DPI.
	''' </summary>
	Private scaleFactor As Double
	Private renderScale As Double

	''' <summary>
	''' Subtracted from the screen height when fitting the graphic, so the scaled height is kept to
	''' at most the screen height minus 44.
	''' </summary>
	Private Const BarHeight As Double = 44
	Private renderPrecision As Integer
	Private viewCode As String

	''' <summary>
	''' Only stores settings; nothing is loaded until GetGraphic. The password keys StringCipher
	''' both when GetGraphic writes the description file and in Decrypt. If it differs across runs,
	''' decryption fails and HasChanged reports a change.
	''' </summary>
	Public Sub New(password As String, RepPelronoInfo As String, RepPelronoSnapshot As String, RepPelronoSettings As String, Precision As Integer, Email As String)
		scaleFactor = 1.0
		renderScale = 1.25

		renderPrecision = Precision

		infoFolder = RepPelronoInfo
		snapshotFolder = RepPelronoSnapshot
		settingsFolder = RepPelronoSettings
		senderEmail = Email

		InitializeComponent()

		storedPassword = password

		SnapshotCanvas.Margin = New Thickness(0)
		SnapshotCanvas.Background = Brushes.Transparent
		AddChild(SnapshotCanvas)
	End Sub

	''' <summary>
	''' Decides whether a graphic needs a new snapshot. Returns False only when the info file and
	''' the PNG both exist, the decrypted text is longer than 21 characters, and it starts with the
	''' current ModifyTime_ marker. When the marker differs, the old files are first moved out of
	''' their folders. Every other case returns True.
	''' </summary>
	Public Function HasChanged(fileName As String) As Boolean
		' Must match the first line GetGraphic writes. currentAspect has to be set before this is
		' called, which GetGraphic does first.
		Dim myModifyTime As String = "ModifyTime_" & currentAspect.ModificationTime
		Dim myInfoFile As String = infoFolder & "\" & fileName
		' The name built by GetGraphic ends in .png, so it is the same in both folders unless it
		' contains "information".
		Dim mySnapshotFile As String = snapshotFolder & "\" & fileName.Replace("information", "snapshot")

		If Not System.IO.File.Exists(myInfoFile) Then
			Return True ''if it does not exist it has changed
		End If
		If Not System.IO.File.Exists(mySnapshotFile) Then
			Return True ''if the snapshot file does not exist it has changed
		End If
		' Decrypt returns "Failed" when the cipher throws; that is 6 characters, so it fails the
		' length test and the graphic counts as changed.
		Dim temp As String = Decrypt(myInfoFile, storedPassword)
		If temp.Length > 21 Then
			If temp.Substring(0, myModifyTime.Length) <> myModifyTime Then
				' Replacing folder plus backslash with the folder alone moves each stale file out
				' of its folder, to a name that joins the folder name to the file name. For
				' example, Info\a.png becomes Infoa.png. File.Move throws to the caller if that
				' target already exists.
				System.IO.File.Move(myInfoFile, myInfoFile.Replace(infoFolder & "\", infoFolder))
				System.IO.File.Move(mySnapshotFile, mySnapshotFile.Replace(snapshotFolder & "\", snapshotFolder))
				Return True
			Else
				Return False
			End If
		End If
		Return True
	End Function


	''' <summary>
	''' Order of work: HasChanged, then release and recreation of viewer, adapter and storage,
	''' scaling, building the description, creating the viewer, starting the capture timer, and
	''' writing the encrypted description. The PNG is written later, on the timer tick.
	''' </summary>
	Public Sub GetGraphic(myObject As ABBObject, myAspect As ABBAspect, objectManager As IAfwObjectManager, Code As String)

		currentObject = myObject
		currentAspect = myAspect
		viewCode = Code

		' Example: object Pump/1 with aspect Main:View gives Pump_1_Main_View_<object id>_<aspect
		' id>.png after the replacements below.
		Dim mySnapShotFile As String = myObject.Name & _
		"_" & _
		myAspect.Name & _
		"_" & _
		myObject.id.ToString() & _
		"_" & _
		myAspect.id.ToString() & _
		".png"
		' Each listed sequence becomes an underscore. imageCaptureTimer_Tick repeats the same list
		' to name the PNG, and HasChanged looks for the PNG under this name, so the two lists must
		' stay identical.
		mySnapShotFile = mySnapShotFile.Replace("\\", "_")
		mySnapShotFile = mySnapShotFile.Replace("/", "_")
		mySnapShotFile = mySnapShotFile.Replace(":", "_")
		mySnapShotFile = mySnapShotFile.Replace("*", "_")
		mySnapShotFile = mySnapShotFile.Replace("?", "_")
		mySnapShotFile = mySnapShotFile.Replace("""", "_")
		mySnapShotFile = mySnapShotFile.Replace("<", "_")
		mySnapShotFile = mySnapShotFile.Replace(">", "_")
		mySnapShotFile = mySnapShotFile.Replace("|", "_")

		' An unchanged graphic is skipped entirely: no viewer is created and no files are written.
		If Not (HasChanged(mySnapShotFile)) Then
			isDone = True
			Return
		End If

		aspectRef = Nothing
		aspectRef = New AfwAspectRef(myAspect.Object.id, myAspect.id)

		afwAspect = Nothing
		' The canvas is cleared before the old viewer is disposed, so the disposed control is no
		' longer in the visual tree.
		SnapshotCanvas.Children.Clear()
		afwAspect = objectManager.GetAspect(aspectRef.ObjectId, aspectRef.AspectId)

		' The previous graphic's viewer and adapter are released before new ones are made, so only
		' one of each is held at a time.
		If graphicsViewer IsNot Nothing Then
			Dim graphicsViewerIDisposable As IDisposable = graphicsViewer
			If graphicsViewerIDisposable IsNot Nothing Then
				graphicsViewerIDisposable.Dispose()
			End If
			graphicsViewer.Dispose()
			graphicsViewer = Nothing
		End If

		If accessAdapter IsNot Nothing Then
			Dim accessAdapterIDisposable As IDisposable = accessAdapter
			If accessAdapterIDisposable IsNot Nothing Then
				accessAdapterIDisposable.Dispose()
			End If
			accessAdapter.Dispose()
			accessAdapter = Nothing
		End If
		Try
			' On failure the messages are shown and accessAdapter stays Nothing. The description
			' file is still built and written, but no viewer is created and isDone is set.
			accessAdapter = New SystemAccessAdapter(objectManager.Context, afwAspect.Id, OperationalMode.OPERATIONSTS, Nothing)
		Catch ex As Exception
			System.Windows.MessageBox.Show("Error ......")
			System.Windows.MessageBox.Show(ex.Message)
		End Try

		Try
			If elementStorage IsNot Nothing Then
				elementStorage.Dispose()
				elementStorage = Nothing
			End If

			If graphicElement IsNot Nothing Then
				graphicElement = Nothing
			End If
			elementStorage = New ElementStorage(objectManager)
			graphicElement = elementStorage.GetElement(afwAspect)

			' The primary screen's pixel bounds limit the display scale.
			Dim screenWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
			Dim screenHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
			' Scale the graphic so that the whole object is visible on the screen.

			scaleFactor = 1.0 ' Start with the scale set to maximum.
			' Example with a 1920x1080 screen and a 300x400 element: 300 < 535 raises the scale to
			' 535/300 ≈ 1.783, and 535 fits the width. Then 400 × 1.783 ≈ 713 is under 1080 − 44 =
			' 1036, so 1.783 stands. The later checks win, so a graphic too wide or tall for the
			' screen ends narrower than 535.
			If graphicElement.Width * scaleFactor < MinimumGraphicWidth + MinimumPelronoWidth Then
				scaleFactor = (MinimumGraphicWidth + MinimumPelronoWidth) / graphicElement.Width
			End If
			If graphicElement.Width * scaleFactor > screenWidth Then
				scaleFactor = (screenWidth / graphicElement.Width)
			End If

			If graphicElement.Height * scaleFactor > screenHeight - BarHeight Then
				scaleFactor = ((screenHeight - BarHeight) / graphicElement.Height)
			End If

			' The canvas is 120 wider and 22 taller than the scaled graphic, leaving room around
			' the viewer at (10, 8) and for the From label below it.
			Me.SnapshotCanvas.Width = graphicElement.Width * scaleFactor + 120
			Me.SnapshotCanvas.Height = graphicElement.Height * scaleFactor + 22

			graphicWidth = graphicElement.Width * scaleFactor
			graphicHeight = graphicElement.Height * scaleFactor
			Me.Height = graphicElement.Height * scaleFactor
			Me.Width = graphicElement.Width * scaleFactor

			' Added to increase precision
			renderScale = renderPrecision / scaleFactor
			' Continuing the example with renderPrecision 2: renderScale = 2 / 1.783 ≈ 1.122 and
			' scaleFactor becomes 2, so the PrecisionX_ line records renderPrecision rather than
			' the display scale.
			scaleFactor = scaleFactor * renderScale

			arrangeLeft = 1400
			arrangeTop = 0

			Dim myStr As String
			Dim i As Integer
			Dim j As Integer = 0

			' The description is plain Key_value lines. The first line must stay ModifyTime_
			' because HasChanged compares only the start of the decrypted text.
			myStr = "ModifyTime_" & currentAspect.ModificationTime.ToString & Environment.NewLine
			myStr &= "ObjectName_" & myObject.Name & Environment.NewLine
			myStr &= "AspectName_" & myAspect.Name & Environment.NewLine
			myStr &= "ObjectID_" & myObject.id.ToString & Environment.NewLine
			myStr &= "AspectID_" & myAspect.id.ToString & Environment.NewLine
			myStr &= "Aspect_Cat_" & myAspect.AspectCategory.Name & Environment.NewLine
			myStr &= "PelronoInfo_" & graphicElement.GetCustomViewSelection.GetPresentation(False, True, False, True) & Environment.NewLine
			myStr &= "PresentationMode_" & graphicElement.PresentationMode.ToString & Environment.NewLine
			myStr &= "ObjectAware_" & graphicElement.ObjectAware.ToString & Environment.NewLine
			myStr &= "Width_" & graphicElement.Width.ToString & Environment.NewLine
			myStr &= "Height_" & graphicElement.Height.ToString & Environment.NewLine
			myStr &= "PrecisionX_" & scaleFactor.ToString & Environment.NewLine
			myStr &= "PrecisionY_" & Environment.NewLine
			myStr &= "MaxViewCount_" & (3.0).ToString & Environment.NewLine
			myStr &= Environment.NewLine
			myStr &= Environment.NewLine

			' Add the information about variables:
			j = 0
			' One Expression_Info_ line per expression variable, with its name and presentation
			' string, preceded by a blank line only when there is at least one.
			If graphicElement.ExpressionVariables.Count > 0 Then
				myStr &= Environment.NewLine
				Do While j < graphicElement.ExpressionVariables.Count
					myStr &= String.Concat("Expression_Info_", graphicElement.ExpressionVariables(j).Name, ": ", graphicElement.ExpressionVariables(j).Expression.GetPresentation(True, True, True, True), Environment.NewLine)
					j += 1
				Loop
			End If
			' We want to dump the actual graphics.items and their properties. These are not elements.
			' Each item in GraphicItems() is of type DynamicPropertiesItem and has the following properties
			' "Name"						: GraphicItems(n).Name ( A local name in the target element )
			' "PropertiesCount" ( int ) 	: GraphicItems(n).Properties.count
			' "Properties" ( Array ) 	: GraphicItems(n).Properties(m).Name ( Property Name )
			' Value ( Property Value )  	: GraphicItems(n).Properties(m).Value
			' "TypeName"  					: GraphicItems(n).TypeName

			' Add views
			For i = 0 To (graphicElement.NumberOfViews - 1) Step 1
				' Set the view to retrieve the information from.
				graphicElement.CurrentView = i
				' Store the information
				myStr &= Environment.NewLine
				' Switching CurrentView changes which GraphicItems are listed, so each view gets a
				' View_ header followed by its own items.
				myStr &= "View_" & graphicElement.CurrentView.ToString & Environment.NewLine
				' Now store all information concerning dynamic items
				j = 0
				' For each item, the first property adds a blank line and a header of item name
				' and TypeName, so items with no properties produce no lines. Each property then
				' adds a line of item name, property name and value presentation.
				Do While j < graphicElement.GraphicItems.Count
					Dim k As Integer = 0
					Dim property1 As String
					Dim once As Boolean = False
					' DirectCast requires every entry of GraphicItems to be a
					' DynamicPropertiesItem. Any other type throws, and the outer Catch sets
					' isDone without writing the description file.
					Do While k < DirectCast(graphicElement.GraphicItems(j), DynamicPropertiesItem).Properties.Count
						property1 = DirectCast(graphicElement.GraphicItems(j), DynamicPropertiesItem).Properties(k).Name

						If once = False Then
							myStr += "" & Environment.NewLine
							once = True
							myStr = String.Concat(myStr, DirectCast(graphicElement.GraphicItems(j), DynamicPropertiesItem).Name, "                         : ", DirectCast(graphicElement.GraphicItems(j), DynamicPropertiesItem).TypeName, Environment.NewLine)
						End If

						' A property whose value cannot be presented is left out without stopping
						' the loop.
						Try
							myStr = String.Concat(myStr, DirectCast(graphicElement.GraphicItems(j), DynamicPropertiesItem).Name, ": ", property1, ": ", DirectCast(graphicElement.GraphicItems(j), DynamicPropertiesItem).Properties(k).Value.GetPresentation(True, True, True, True), Environment.NewLine)
						Catch ex As Exception
						End Try

						k += 1
					Loop
					j += 1
				Loop
			Next
			' After the loop the element is left on view index 2, whatever NumberOfViews was.
			graphicElement.CurrentView = 3 - 1

			myStr &= "" & Environment.NewLine

			' Store the Special as Custom View information.
			myStr &= "CustomView_1: Special " & Environment.NewLine
			' These custom-view lines are fixed text, not derived from the element.
			myStr &= "CustomView_Width_1_2500" & Environment.NewLine
			myStr &= "CustomView_Height_1_2000" & Environment.NewLine

			myStr &= "CustomView_GraphicArea_1_(1800/1400)/(1660/1250)" & Environment.NewLine

			If accessAdapter Is Nothing Then
				' Error message has already been shown.
				isDone = True
			Else
				Dim MyCV As New Special

				' Aspect category CI_210 and the three listed view codes use genericElementId;
				' every other graphic uses elementReference.
				If myAspect.AspectCategory.Name = "CI_210" Or Code = "aCV_24_x_x_2" Or Code = "aCV_50_x_x_3" Or Code = "aCV_23_x_x_1" Then
					MyCV.GetGraphicsViewerControl(accessAdapter, graphicsViewer, genericElementId, AddressOf SnapshotWindow_ShowMessage)
				Else
					MyCV.GetGraphicsViewerControl(accessAdapter, graphicsViewer, elementReference, AddressOf SnapshotWindow_ShowMessage)

				End If
				MyCV = Nothing
			End If

			If graphicsViewer IsNot Nothing Then
				' Only an empty customViewName hosts the viewer and starts the capture; otherwise
				' isDone is set and no PNG is made.
				If customViewName = String.Empty Then
					graphicsViewer.ActionTopOfTabs()
					graphicsViewer.SetHost(Me)

					graphicsViewer.Margin = New Thickness(15)
					' The viewer is sized to the window, which was set to the scaled graphic size,
					' and capped at that same size by MaxWidth and MaxHeight.
					graphicsViewer.Resize(New Size(Width, Height))
					graphicsViewer.MaxWidth = graphicWidth
					graphicsViewer.MaxHeight = graphicHeight
					graphicsViewer.Background = Brushes.LightGray

					' Below - Added to show title and from mail
					SnapshotCanvas.Children.Clear()
					SnapshotCanvas.Children.Add(graphicsViewer)
					Canvas.SetLeft(graphicsViewer, 10)
					Canvas.SetTop(graphicsViewer, 8)

					' From:
					If (graphicWidth > MinimumPelronoWidth) Then
						' The label sits directly under the scaled graphic at x = 32, and only
						' graphics wider than 425 scaled units get one.
						Dim c As New Controls.Label
						c.Background = Brushes.Transparent
						c.Padding = New Thickness(0)
						c.FontSize = 12
						c.Height = 16

						c.Foreground = Brushes.Blue
						c.Content = "From: " & senderEmail
						Canvas.SetLeft(c, 32)
						Canvas.SetTop(c, graphicHeight)
						SnapshotCanvas.Children.Add(c)
					End If
					' The capture area grows to cover the label and the space around the viewer.
					' With the example's 535 × 713, it becomes 690 × 738.
					graphicHeight = graphicHeight + 25
					graphicWidth = graphicWidth + 155

					' Capture cannot run yet because the viewer has not been laid out; the timer
					' defers it to a later dispatcher pass.
					imageCaptureTimer_Create()

				Else
					isDone = True
				End If
			End If

			' Save file to disk
			mySnapShotFile = infoFolder & "\" & mySnapShotFile

			' A file already at this path is replaced, so it holds one encrypted text.
			Dim infoStream As New StreamWriter(mySnapShotFile, False)
			' The whole description is encrypted as one string with the stored password and
			' written as one line, which Decrypt reads back with ReadToEnd.
			Dim myRepEncrypter As New StringCipher(storedPassword)
			myStr = myRepEncrypter.EncryptStringToString(myStr)
			myRepEncrypter = Nothing

			infoStream.WriteLine(myStr)
			infoStream.Close()
			infoStream.Dispose()
			infoStream = Nothing

		Catch ex As Exception
			' Any failure while loading, scaling, describing or writing ends the run with isDone
			' set. Nothing is reported, and the description file may not exist.
			isDone = True
		End Try
	End Sub

	''' <summary>
	''' Reads the whole file and decrypts it with the given password. Only CryptographicException is
	''' caught; a missing file throws to the caller, which HasChanged avoids by checking existence
	''' first.
	''' </summary>
	Public Function Decrypt(f As String, password As String) As String
		Dim d As String
		Dim myStreamReader As System.IO.StreamReader
		myStreamReader = New System.IO.StreamReader(f)
		d = myStreamReader.ReadToEnd()
		myStreamReader.Close()
		myStreamReader.Dispose()
		myStreamReader = Nothing
		Dim myRepEncrypter As StringCipher
		myRepEncrypter = New StringCipher(password)
		Try
			Decrypt = myRepEncrypter.DecryptStringFromString(d)
		Catch ex As System.Security.Cryptography.CryptographicException
			' At the moment there is no way to check if the decryption succeeded other than to catch the exception.
			Decrypt = "Failed"
		End Try
	End Function

	''' <summary>
	''' PackageStore.AddPackage throws if the URI is already registered. The Finally block removes
	''' it each time so that the next capture can reuse the same URI.
	''' </summary>
	Private Sub CaptureXps(targetPanel As Panel)
		Dim packageUriString As String = "pack://SnapshotWindow"
		Dim packageUri As New Uri(packageUriString)

		Try
			Dim myVisual As Visual
			Using myMemoryStream As New MemoryStream
				Dim xpsPackage As System.IO.Packaging.Package = System.IO.Packaging.Package.Open(myMemoryStream, FileMode.Create, FileAccess.ReadWrite)
				System.IO.Packaging.PackageStore.AddPackage(packageUri, xpsPackage)
				' The XPS document lives only in memory. It turns the panel into a fixed-page
				' visual, which RenderToBitmap rasterizes at graphicWidth × graphicHeight.
				Using xpsDocument1 As New XpsDocument(xpsPackage, System.IO.Packaging.CompressionOption.Normal, packageUriString)
					' The cast requires the panel's first child to be the GraphicsViewerControl,
					' which GetGraphic adds first after clearing the canvas. Otherwise it throws
					' and capturedImage is left Nothing.
					Dim myContext As AfwDynamicGraphics.Context = DirectCast(targetPanel.Children(0), GraphicsViewerControl).Context

					myVisual = RenderToVisual(xpsDocument1, targetPanel)

					capturedImage = RenderToBitmap(myVisual, graphicWidth, graphicHeight)
				End Using
				myMemoryStream.Dispose()
				myMemoryStream.Close()
			End Using

		Catch ex As Exception
			' A failed capture leaves capturedImage Nothing, which makes imageCaptureTimer_Tick
			' write no PNG.
			capturedImage = Nothing

		Finally
			If System.IO.Packaging.PackageStore.GetPackage(packageUri) IsNot Nothing Then
				System.IO.Packaging.PackageStore.RemovePackage(packageUri)
			End If
		End Try
	End Sub

	' Handles situations where the width of the element is bigger than the screen.
	Private Function RenderToBitmap(myVisual As Visual, displayWidth As Double, displayHeight As Double) As BitmapSource
		Try
			If myVisual Is Nothing Then
				Return Nothing
			End If
			Dim targetBitmap As RenderTargetBitmap

			targetBitmap = Nothing
			If displayWidth > 0 Then
				If displayHeight > 0 Then
					' Pixel size and DPI both scale by renderScale, so the image keeps the display
					' size in device-independent units while carrying more pixels. For example,
					' 690 × 738 at renderScale ≈ 1.122 gives about 774 × 828 pixels at about 107.7
					' DPI.
					targetBitmap = New RenderTargetBitmap(Convert.ToInt32(displayWidth * renderScale), Convert.ToInt32(displayHeight * renderScale), 96 * renderScale, 96 * renderScale, PixelFormats.Pbgra32)
					Dim presenter As New ContentPresenter
					presenter.Content = myVisual
					presenter.Margin = New Thickness(0)
					Dim myViewBox As New Viewbox
					myViewBox.Child = presenter
					myViewBox.Stretch = Stretch.None
					myViewBox.Measure(New Size(displayWidth, displayHeight))
					' Stretch.None keeps the page at its own size. Measure, Arrange and
					' UpdateLayout run a full layout pass so that the Viewbox has a size before
					' Render.
					myViewBox.Arrange(New Rect(arrangeLeft, arrangeTop, displayWidth, displayHeight))
					myViewBox.UpdateLayout()
					targetBitmap.Render(myViewBox)
				End If
			End If
			' Nothing is returned when either display dimension is zero or negative.
			Return targetBitmap
		Catch ex As Exception
			' The rethrown exception keeps the original's text and stack trace but not its type.
			Throw New Exception(ex.ToString)
		End Try
	End Function

	Public Function GetHostWindow() As Window
		Return GetWindow(Me)
	End Function


	''' <summary>
	''' Releases storage, viewer and adapter, then closes the window. SnapshotCanvas becomes
	''' Nothing, so a later GetGraphic throws when it clears the canvas.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If elementStorage IsNot Nothing Then
			elementStorage.Dispose()
			elementStorage = Nothing
		End If
		If graphicElement IsNot Nothing Then
			graphicElement = Nothing
		End If
		If SnapshotCanvas IsNot Nothing Then
			SnapshotCanvas.Children.Clear()
			SnapshotCanvas = Nothing
		End If
		If graphicsViewer IsNot Nothing Then
			Dim graphicsViewerIDisposable As IDisposable = graphicsViewer
			If graphicsViewerIDisposable IsNot Nothing Then
				graphicsViewerIDisposable.Dispose()
			End If
			graphicsViewer.Dispose()
			graphicsViewer = Nothing
		End If

		If accessAdapter IsNot Nothing Then
			Dim accessAdapterIDisposable As IDisposable = accessAdapter
			If accessAdapterIDisposable IsNot Nothing Then
				accessAdapterIDisposable.Dispose()
			End If
			accessAdapter.Dispose()
			accessAdapter = Nothing
		End If
		Close()

	End Sub


	''' <summary>
	''' Stopping the timer and removing the handler makes the capture run once per
	''' imageCaptureTimer_Create call.
	''' </summary>
	Private Sub imageCaptureTimer_Tick(sender As Object, e As EventArgs)
		CaptureXps(SnapshotCanvas)
		imageCaptureTimer.Stop()
		imageCaptureTimer.IsEnabled = False
		RemoveHandler imageCaptureTimer.Tick, AddressOf Me.imageCaptureTimer_Tick
		''To save as PNG
		Dim capture As BitmapEncoder
		capture = New PngBitmapEncoder()
		Try
			' Save to file
			Dim mySnapShotFile As String = currentObject.Name & "_" & _
			currentAspect.Name & "_" & _
			currentObject.id.ToString() & "_" & _
			currentAspect.id.ToString() & _
			".png"

			mySnapShotFile = mySnapShotFile.Replace("\\", "_")
			mySnapShotFile = mySnapShotFile.Replace("/", "_")
			mySnapShotFile = mySnapShotFile.Replace(":", "_")
			mySnapShotFile = mySnapShotFile.Replace("*", "_")
			mySnapShotFile = mySnapShotFile.Replace("?", "_")
			mySnapShotFile = mySnapShotFile.Replace("""", "_")
			mySnapShotFile = mySnapShotFile.Replace("<", "_")
			mySnapShotFile = mySnapShotFile.Replace(">", "_")
			mySnapShotFile = mySnapShotFile.Replace("|", "_")
			' This repeats GetGraphic's naming so the PNG lands in snapshotFolder under the same
			' name as the description file in infoFolder, which HasChanged relies on.
			mySnapShotFile = snapshotFolder & "\" & mySnapShotFile

			' If capturedImage is Nothing, this throws before the file is opened. The exception is
			' swallowed, no PNG is written, and isDone is still set.
			capture.Frames.Add(BitmapFrame.Create(capturedImage))
			' FileMode.Create overwrites a PNG left from an earlier capture.
			Dim snapStream As New FileStream(mySnapShotFile, FileMode.Create)
			capture.Save(snapStream) ''File Location 
			snapStream.Close()
			snapStream.Dispose()
			snapStream = Nothing

		Catch ex As Exception
		End Try

		' Added to mark the completion of the snapshot
		isDone = True

	End Sub

	Private Sub imageCaptureTimer_Create()
		' A timer left from an earlier graphic is stopped before a new one replaces it.
		If imageCaptureTimer IsNot Nothing Then
			imageCaptureTimer.IsEnabled = False
			imageCaptureTimer.Stop()
			imageCaptureTimer = Nothing
		End If

		''timer needs to tick at least once for the canvas to show up
		imageCaptureTimer = New DispatcherTimer()
		AddHandler imageCaptureTimer.Tick, New EventHandler(AddressOf imageCaptureTimer_Tick)

		' A zero interval runs the tick as soon as the dispatcher reaches it, after the pending
		' layout and render work, which has higher priority.
		imageCaptureTimer.Interval = New TimeSpan(0, 0, 0, 0, 0)
		imageCaptureTimer.Start()
	End Sub

	Private Sub SnapshotWindow_ShowMessage(messageType As AfwDynamicGraphics.DisplayMessageType, message As String, messageId As String, messageIsExternal As Boolean, messageContainsHtml As Boolean)
	End Sub

	''' <summary>
	''' Writes the element as a single fixed page into the XPS document and returns that page's
	''' visual. Exceptions are rethrown as a plain Exception carrying the full text.
	''' </summary>
	Private Function RenderToVisual(document As XpsDocument, targetElement As UIElement) As Visual

		Dim systemVisual As Visual
		Try
			Dim writer As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(document)
			writer.Write(targetElement)
			systemVisual = document.GetFixedDocumentSequence().DocumentPaginator.GetPage(0).Visual
		Catch ex As Exception
			Throw New Exception(ex.ToString)
		End Try
		Return systemVisual
	End Function

	''' <summary>
	''' Converts a point relative to the Host control to screen coordinates
	''' </summary>
	Public Function ToScreenCoordinates(p As Point) As Point Implements IViewPanelHost.ToScreenCoordinates
		Return PointToScreen(p)
	End Function

	''' <summary>
	''' Returns <code>true</code> if the host window is the active window in the windows session
	'''  otherwise <code>false</code> is returned
	''' </summary>
	Public Function IsActiveForm() As Boolean Implements IViewPanelHost.IsActiveForm
		' These host answers are constant: the viewer is always told the window is active, visible
		' and not minimized, whatever its real state.
		Return True
	End Function

	''' <summary>
	''' Returns <code>true</code> if the host window is minimized otherwise <code>false</code>
	'''  is returned.
	''' </summary>
	Public Function IsIconic() As Boolean Implements IViewPanelHost.IsIconic
		Return False
	End Function

	''' <summary>
	''' Returns <code>true</code> if the host window is visible otherwise <code>false</code>
	'''  is returned.
	''' </summary>
	Public Function IsVisible() As Boolean Implements IViewPanelHost.IsVisible
		Return True
	End Function

End Class
