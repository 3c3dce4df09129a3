Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.xml
Imports edu.obrelia.zalbemex.multicorp.corrcase

Namespace multicorp.prototype
    ''' <summary>
    ''' The "prototype-manager" is similar to the Prototype design pattern as defined by Gamma and friends. 
    ''' It's an optimization that allows objects that are expensive to produce – 
    ''' because of needing to read from disk or network, for example – 
    ''' to be cloned from an object that is already in memory.
    ''' The Prototype design pattern always has a place for an object to store its prototypes. This is a Registry.
    ''' </summary>
    Public NotInheritable Class ProtoManager
        Private Shared isStandAlone As Boolean = True
        Public Shared Property standAloneSession() As Boolean
            Get
                Return isStandAlone
            End Get
            Set(ByVal value As Boolean)
                isStandAlone = value
            End Set
        End Property
        'to load initial parameters, several prototypes are loaded, only work for stand alone session

        ''' <summary>
        ''' Dictionary to store AbstractModel
        ''' </summary>
        Dim prototypes As New Dictionary(Of String, AbstractModel)

        ''' <summary>
        ''' All modules related to multicorp
        ''' Key is module name, Value is the version number of the module
        ''' </summary>
        Private Shared modules As Dictionary(Of String, String)

        ''' <summary>
        '''Np preload=0; preload with prototypes define in default, can be set by the option buttons of SETTINGS dialog, default value is 0
        ''' 1, preload with all prototypes of the application
        ''' 2, cache prototype used in a case
        ''' </summary>
        Private preload As Integer

        ''' <summary>
        ''' The constructor is private, so only getProtoManager creates an instance. It also
        ''' replaces the shared modules dictionary.
        ''' </summary>
        Private Sub New()

            modules = New Dictionary(Of String, String)
            modules.Add(Reflection.Assembly.GetExecutingAssembly().GetName().Name, _
             Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString() + "." + _
             Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString() + "." + _
             Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision.ToString())

            ' If the PRELOAD_MODELS setting is missing, preload stays 0 and nothing is preloaded.
            ' Whatever the value, getModel loads a missing prototype on demand.
            Dim pre As OptionParameter = DataController.getAllSettings().getParameter(NameList.PRELOAD_MODELS)
            If Not pre Is Nothing Then
                preload = pre.CurrentOption
                If preload = 0 Then
                    preloadPrototypes()
                End If
            End If

        End Sub

        ''' <summary>
        ''' preload prototypes configured to be preloaded in default.xml
        ''' </summary>
        Private Sub preloadPrototypes()
            Dim doc As XDocument = DataController.getDefaultXDoc()
            For Each modeln In (From m In doc.Descendants(XName.Get("Model", "")))
                If Not modeln.Attribute("preload") Is Nothing Then
                    ' Only the exact text "true" counts, so "True" is skipped.
                    If modeln.Attribute("preload").Value = "true" Then
                        ' A Model element without a name attribute throws here, out of the
                        ' constructor.
                        addPrototype(modeln.Attribute("name").Value)
                    End If
                End If
                'add all the modesl configured by default model elements

            Next


        End Sub

        Public Shared Function getProtoManager() As ProtoManager
            If instance Is Nothing Then
                instance = New ProtoManager()
            End If
            Return instance
        End Function

        ''' <summary>
        ''' Add a prototype model
        ''' </summary>
        ''' <param name="modelName">the name of the model, defined in default.xml by element model</param>
        Public Sub addPrototype(ByVal modelName As String)
            Dim modelDoc As XDocument = DataController.getDefaultXDoc()
            ' When several Model elements share a name, the first one is used.
            Dim query = From element In modelDoc.Descendants(XName.Get("Model", "")) Where element.@name = modelName
            If query.FirstOrDefault IsNot Nothing Then
                ' Any failure is swallowed and no prototype is stored. This covers a missing
                ' assembly or className attribute, readDefaultValue throwing, or Add meeting a
                ' name that is already cached, in which case the existing prototype is kept.
                Try
                    Dim assemblyName As String = query.First.Attribute("assembly").Value
                    Dim classPath As String = query.First.Attribute("className").Value

                    Dim model As AbstractModel = Me.getModelByReflection(modelName, assemblyName, classPath)
                    If Not model Is Nothing Then
                        model.readDefaultValue()
                        prototypes.Add(modelName, model)
                    End If
                Catch
                End Try
            End If
        End Sub

        Public Function getModel(ByVal modelName As String) As AbstractModel
            ' A missing prototype is loaded and cached on first request. A load that fails is
            ' retried on every call, because nothing is stored.
            If Not prototypes.ContainsKey(modelName) Then
                'cach model
                addPrototype(modelName)
            End If


            If prototypes.ContainsKey(modelName) Then
                ' The CorrosionCase prototype itself is handed out and removed from the cache, so
                ' the next request loads a fresh one.
                If modelName = "CorrosionCase" Then
                    'singleton need clone prototype to get new prototype.
                    Dim model As CorrosionCase = prototypes(modelName)
                    prototypes.Remove(modelName)
                    Return model
                Else
                    ' Other models are returned as clones, and the prototype stays cached.
                    Return prototypes(modelName).Clone()
                End If
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns Nothing when no public parameterless constructor exists, or on any exception. An
        ''' unknown class name makes GetType return Nothing, so the GetConstructors call throws and
        ''' the error is traced.
        ''' </summary>
        Private Function getModelByReflection(ByVal modelName As String, ByVal assemblyName As String, ByVal classPath As String) As AbstractModel
            Dim model As AbstractModel = Nothing
            Try
                Dim assembly0 As Reflection.Assembly = Reflection.Assembly.Load(assemblyName)
                Dim modelType As Type = assembly0.GetType(classPath)

                Dim pis As Reflection.ConstructorInfo() = modelType.GetConstructors()
                For Each pi As Reflection.ConstructorInfo In pis
                    If pi.GetParameters().Count = 0 Then
                        model = pi.Invoke(Nothing)
                        Exit For
                    End If
                Next

                Dim key As String = assembly0.GetName().Name
                Dim mvalue As String = assembly0.GetName().Version.Major.ToString() + "." + assembly0.GetName().Version.Minor.ToString() + "." + assembly0.GetName().Version.Revision.ToString()

                ' Only the first version recorded for each assembly name is kept.
                If Not modules.ContainsKey(key) Then
                    modules.Add(key, mvalue)
                End If


            Catch ex As Exception
                Trace.WriteLine("Model " + modelName + "[assembly=" + assemblyName + ", class=" + classPath + "]" + " was failed invoked by reflection, instead invoked by name", TraceEventType.Information.ToString())
            End Try
            Return model
        End Function

        ''' <summary>
        ''' The modules whose models were made: assembly name and its version.
        ''' </summary>
        Public Shared Function getModules() As Dictionary(Of String, String)
            Return modules
        End Function

        Private Function getModelByName(ByVal modelname As String) As AbstractModel
            Return Nothing

        End Function

        Private Shared instance As ProtoManager
    End Class
End Namespace
