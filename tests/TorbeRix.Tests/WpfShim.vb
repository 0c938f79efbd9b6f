Imports System.Collections.Immutable
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Reflection.Metadata
Imports System.Reflection.Metadata.Ecma335
Imports System.Reflection.PortableExecutable

''' <summary>
''' Test helper, not part of the client. Mono has no WPF, and its WindowsBase lacks members the client
''' calls. Before the client loads, this writes stand-in WPF assemblies into the test folder (where
''' Mono looks first), holding the types, methods and fields that the folder's assemblies reference
''' in them, read off their metadata. A member does nothing and returns the default value, a new
''' object where it returns a class of these assemblies, or an empty enumerator (no windows are
''' open); a delegate without parameters that it is handed runs at once, as Dispatcher.Invoke would
''' run it.
''' </summary>
Public Module WpfShim
    ''' <summary>
    ''' Simple names of the four assemblies this module builds. Key gives type references into them
    ''' a key, and Build neither scans nor reads files in the folder with these names.
    ''' </summary>
    Private ReadOnly Names As String() = {"PresentationFramework", "PresentationCore", "WindowsBase", "WindowsFormsIntegration"}
    ''' <summary>
    ''' Maps each key to its TypeBuilder. Pass 2 fills it in sorted key order. A nested key is its
    ''' outer key plus "+Name", so the outer key sorts first and is already present when
    ''' DefineNestedType needs it.
    ''' </summary>
    Private ReadOnly Types As New Dictionary(Of String, TypeBuilder)
    ''' <summary>
    ''' Holds the types defined as "class". AddMember uses this set to make methods returning one of
    ''' them hand back a new instance.
    ''' </summary>
    Private ReadOnly Classes As New HashSet(Of Type)
    ''' <summary>
    ''' Holds the signatures already defined, as "FullName.name" for fields and
    ''' "FullName.name(T1,T2)" for methods. The same member referenced from several assemblies, or
    ''' several times, is defined once.
    ''' </summary>
    Private ReadOnly Done As New HashSet(Of String)

    ''' <summary>
    ''' Has to run before any assembly in the folder that references these names is loaded, since
    ''' the saved files must be there to be found.
    ''' </summary>
    Public Sub Install()
        ' In a domain of its own, so that the assemblies built are loaded only from their files.
        Dim domain = AppDomain.CreateDomain("WpfShim", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' Build runs inside the new domain. Shared fields are per domain, so Types, Classes and
        ' Done filled there belong to that domain alone.
        domain.DoCallBack(AddressOf Build)
        ' Unloading drops the assemblies built in memory. Only the files that Build saved remain.
        AppDomain.Unload(domain)
    End Sub

    ''' <summary>"assembly|Namespace.Name[+Nested]" of a type reference into a stand-in assembly, else Nothing.</summary>
    Private Function Key(md As MetadataReader, h As TypeReferenceHandle) As String
        ' Key example: a reference with namespace System.Windows and name Window, scoped to
        ' assembly PresentationFramework, gives "PresentationFramework|System.Windows.Window".
        Dim tr = md.GetTypeReference(h)
        Dim name = If(tr.Namespace.IsNil, "", md.GetString(tr.Namespace) & ".") & md.GetString(tr.Name)
        ' A nested type's scope is its outer type's reference. It gets a key only if the outermost
        ' type lies in one of Names, e.g. "...|A.B+C".
        If tr.ResolutionScope.Kind = HandleKind.TypeReference Then
            Dim outer = Key(md, CType(tr.ResolutionScope, TypeReferenceHandle))
            Return If(outer Is Nothing, Nothing, outer & "+" & name)
        ElseIf tr.ResolutionScope.Kind = HandleKind.AssemblyReference Then
            ' Only the referenced assembly's simple name is compared, so any version of it
            ' matches.
            Dim asm = md.GetString(md.GetAssemblyReference(CType(tr.ResolutionScope, AssemblyReferenceHandle)).Name)
            If Names.Contains(asm) Then Return asm & "|" & name
        End If
        ' References to other assemblies, or with any other scope, give Nothing, and callers skip
        ' them.
        Return Nothing
    End Function

    Private Sub Build()
        ' The new domain was created with the current setup, so this is the same test folder.
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        ' Files without metadata, such as native DLLs, are dropped here.
        Dim pes = IO.Directory.GetFiles(dir).Where(Function(f) {".dll", ".exe"}.Contains(IO.Path.GetExtension(f)) AndAlso Not Names.Contains(IO.Path.GetFileNameWithoutExtension(f))).
            Select(Function(f) New PEReader(IO.File.OpenRead(f))).Where(Function(p) p.HasMetadata).ToList()
        Dim mds = pes.Select(Function(p) p.GetMetadataReader()).ToList()
        ' Local lists the folder's own assembly names. SigProvider resolves types from those to
        ' Object instead of loading them.
        Dim sig As New SigProvider With {.Local = New HashSet(Of String)(mds.Select(Function(md) md.GetString(md.GetAssemblyDefinition().Name)))}
        ' Pass 1: the types wanted, which are interfaces (implemented) and which value types (by their
        ' signatures); a value type with members of its own is a struct, else an enum.
        Dim wanted As New SortedDictionary(Of String, String)
        ' Keys of types that have at least one referenced member. Pass 1 uses it to tell structs
        ' from enums.
        Dim withMembers As New HashSet(Of String)
        For Each md In mds
            ' Every reference into Names starts as a class. The ContainsKey test keeps an earlier
            ' "interface" from being reset by another assembly's reference.
            For Each k In md.TypeReferences.Select(Function(h) Key(md, h)).Where(Function(x) x IsNot Nothing AndAlso Not wanted.ContainsKey(x))
                wanted(k) = "class"
            Next
            ' Only interfaces that some folder type implements become interfaces. Their methods
            ' are then defined abstract, with no body.
            For Each i In md.TypeDefinitions.SelectMany(Function(t) md.GetTypeDefinition(t).GetInterfaceImplementations()).Select(Function(x) md.GetInterfaceImplementation(x).Interface).Where(Function(x) x.Kind = HandleKind.TypeReference)
                If Key(md, CType(i, TypeReferenceHandle)) IsNot Nothing Then wanted(Key(md, CType(i, TypeReferenceHandle))) = "interface"
            Next
            For Each m In md.MemberReferences.Select(Function(x) md.GetMemberReference(x))
                If m.Parent.Kind = HandleKind.TypeReference Then withMembers.Add(Key(md, CType(m.Parent, TypeReferenceHandle)))
                ' With sig.Types still Nothing, decoding serves only to record value types in
                ' sig.ValueTypes. The decoded result is discarded.
                If m.GetKind() = MemberReferenceKind.Method Then m.DecodeMethodSignature(sig, Nothing) Else m.DecodeFieldSignature(sig, Nothing)
            Next
            For Each m In md.MethodDefinitions : md.GetMethodDefinition(m).DecodeSignature(sig, Nothing) : Next
            For Each f In md.FieldDefinitions : md.GetFieldDefinition(f).DecodeSignature(sig, Nothing) : Next
            ' Metadata rows are numbered from 1, hence the loops from 1 to the row count.
            For i = 1 To md.GetTableRowCount(TableIndex.TypeSpec) : md.GetTypeSpecification(MetadataTokens.TypeSpecificationHandle(i)).DecodeSignature(sig, Nothing) : Next
            For i = 1 To md.GetTableRowCount(TableIndex.MethodSpec) : md.GetMethodSpecification(MetadataTokens.MethodSpecificationHandle(i)).DecodeSignature(sig, Nothing) : Next
            For i = 1 To md.GetTableRowCount(TableIndex.StandAloneSig)
                Dim s = md.GetStandaloneSignature(MetadataTokens.StandaloneSignatureHandle(i))
                ' A standalone signature holds either locals or a method signature. The header
                ' picks the matching decoder, and any other kind is skipped.
                Dim kind = md.GetBlobReader(s.Signature).ReadSignatureHeader().Kind
                If kind = SignatureKind.LocalVariables Then s.DecodeLocalSignature(sig, Nothing) Else If kind = SignatureKind.Method Then s.DecodeMethodSignature(sig, Nothing)
            Next
        Next
        ' Being a value type overrides the earlier kind. An enum gets no members of its own
        ' besides value__.
        For Each k In sig.ValueTypes : wanted(k) = If(withMembers.Contains(k), "struct", "enum") : Next
        ' Pass 2: the assemblies and types (outer before nested, as the sorted keys come).
        Dim asms As New Dictionary(Of String, AssemblyBuilder)
        For Each n In Names
            ' Save access: the assembly is only written to dir, not run in this domain.
            asms(n) = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(n) With {.Version = New Version(4, 0, 0, 0)}, AssemblyBuilderAccess.Save, dir)
            ' The module file name matches the one Save writes below, n.dll.
            asms(n).DefineDynamicModule(n, n & ".dll")
        Next
        For Each kv In wanted
            ' Example: "WindowsBase|System.Windows.Threading.Dispatcher" has cut = -1 and asm =
            ' "WindowsBase". A nested key cuts at the last "+".
            Dim cut = kv.Key.LastIndexOf("+"c), asm = kv.Key.Substring(0, kv.Key.IndexOf("|"c))
            ' Top-level types take the full "Namespace.Name" after the "|", which DefineType
            ' accepts. Nested ones take just the part after "+".
            Dim name = kv.Key.Substring(If(cut > 0, cut, asm.Length) + 1)
            ' Classes named ...Attribute derive from Attribute so they can be applied as
            ' attributes. Other classes and interfaces get Nothing, i.e. Object or no base.
            Dim parent As Type = If(kv.Value = "struct", GetType(ValueType), If(kv.Value = "enum", GetType([Enum]), If(name.EndsWith("Attribute"), GetType(Attribute), Nothing)))
            ' Structs and enums are sealed, as value types must be.
            Dim ta = If(kv.Value = "interface", TypeAttributes.Interface Or TypeAttributes.Abstract, If(kv.Value = "class", TypeAttributes.Class, TypeAttributes.Sealed))
            Dim tb = If(cut > 0, Types(kv.Key.Substring(0, cut)).DefineNestedType(name, ta Or TypeAttributes.NestedPublic, parent),
                                 asms(asm).GetDynamicModule(asm).DefineType(name, ta Or TypeAttributes.Public, parent))
            ' An enum needs exactly one instance field, value__. Integer is its underlying type
            ' here.
            If kv.Value = "enum" Then tb.DefineField("value__", GetType(Integer), FieldAttributes.Public Or FieldAttributes.SpecialName Or FieldAttributes.RTSpecialName)
            Dim tick = name.IndexOf("`"c)
            ' The arity follows the backtick: "Name`2" gets parameters T0 and T1.
            If tick > 0 Then tb.DefineGenericParameters(Enumerable.Range(0, CInt(name.Substring(tick + 1))).Select(Function(i) "T" & i).ToArray())
            ' On this single-line If every colon-separated statement is conditional. A class gets
            ' a public parameterless constructor, and Done records it so a referenced ".ctor()" is
            ' not defined twice.
            If kv.Value = "class" Then Classes.Add(tb) : tb.DefineDefaultConstructor(MethodAttributes.Public) : Done.Add(tb.FullName & "..ctor()")
            Types(kv.Key) = tb
        Next
        ' Pass 3: the members referenced.
        sig.Types = Types
        For Each md In mds
            For Each m In md.MemberReferences.Select(Function(x) md.GetMemberReference(x))
                Dim tb As TypeBuilder = Nothing
                If m.Parent.Kind = HandleKind.TypeReference Then
                    Dim k = Key(md, CType(m.Parent, TypeReferenceHandle))
                    If k IsNot Nothing Then tb = Types(k)
                ElseIf m.Parent.Kind = HandleKind.TypeSpecification Then
                    ' A parent that is a type specification is usually a generic instance such as
                    ' Foo(Of Integer). Its members belong on Foo's builder.
                    Dim t = md.GetTypeSpecification(CType(m.Parent, TypeSpecificationHandle)).DecodeSignature(sig, Nothing)
                    If t.IsGenericType Then tb = TryCast(t.GetGenericTypeDefinition(), TypeBuilder)
                End If
                If tb IsNot Nothing Then AddMember(tb, md.GetString(m.Name), m, sig)
            Next
        Next
        ' Types are created only after all members are defined, since CreateType seals a builder.
        For Each t In Types.Values : t.CreateType() : Next
        ' Releases the files that the PEReaders hold open.
        pes.ForEach(Sub(p) p.Dispose())
        For Each n In Names : asms(n).Save(n & ".dll") : Next
    End Sub

    Private Sub AddMember(tb As TypeBuilder, name As String, m As MemberReference, sig As SigProvider)
        ' Passing the builder's own T0..Tn lets signatures that mention the type's generic
        ' parameters resolve to them.
        Dim ctx = If(tb.IsGenericTypeDefinition, tb.GetGenericArguments(), Nothing)
        If m.GetKind() = MemberReferenceKind.Field Then
            ' Every field is defined public and static, whatever the reference asked for. Reads
            ' therefore give the default value.
            If Done.Add(tb.FullName & "." & name) Then tb.DefineField(name, m.DecodeFieldSignature(sig, ctx), FieldAttributes.Public Or FieldAttributes.Static)
            Return
        End If
        Dim s = m.DecodeMethodSignature(sig, ctx)
        Dim ps = s.ParameterTypes.ToArray()
        ' Generic methods are skipped. The key uses simple type names, e.g.
        ' "System.Windows.Threading.Dispatcher.Invoke(Action)".
        If s.GenericParameterCount > 0 OrElse Not Done.Add(tb.FullName & "." & name & "(" & String.Join(",", ps.Select(Function(p) p.Name)) & ")") Then Return
        Dim il As ILGenerator
        If name = ".ctor" Then
            il = tb.DefineConstructor(MethodAttributes.Public, CallingConventions.HasThis, ps).GetILGenerator()
            ' Reference types must call the base constructor. NonPublic also finds Attribute's
            ' protected one; value types have none to call.
            If Not tb.IsValueType Then il.Emit(OpCodes.Ldarg_0) : il.Emit(OpCodes.Call, tb.BaseType.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing))
        Else
            Dim attrs = MethodAttributes.Public Or MethodAttributes.HideBySig Or If(s.Header.IsInstance, 0, MethodAttributes.Static)
            ' Interface methods are abstract and virtual, so they get no IL body.
            If tb.IsInterface Then attrs = attrs Or MethodAttributes.Abstract Or MethodAttributes.Virtual Or MethodAttributes.NewSlot
            Dim mb = tb.DefineMethod(name, attrs, If(s.Header.IsInstance, CallingConventions.HasThis, CallingConventions.Standard), s.ReturnType, ps)
            If tb.IsInterface Then Return
            il = mb.GetILGenerator()
            ' Delegates without parameters run: Dispatcher.Invoke(Sub() ...), BeginInvoke(...).
            Dim first = If(s.Header.IsInstance, 1, 0)
            For i = 0 To ps.Length - 1
                ' Only parameters whose Type is a runtime type, not a builder or a type built from
                ' one, are checked against Delegate.
                If ps(i).GetType() IsNot GetType(Object).GetType() OrElse Not GetType([Delegate]).IsAssignableFrom(ps(i)) Then Continue For
                Dim skip = il.DefineLabel()
                ' IL: skip if the argument is Nothing or its Method has any parameters. Otherwise
                ' call DynamicInvoke(Nothing) and discard the result.
                il.Emit(OpCodes.Ldarg, CShort(i + first)) : il.Emit(OpCodes.Brfalse, skip)
                il.Emit(OpCodes.Ldarg, CShort(i + first)) : il.Emit(OpCodes.Callvirt, GetType([Delegate]).GetProperty("Method").GetGetMethod())
                il.Emit(OpCodes.Callvirt, GetType(MethodBase).GetMethod("GetParameters")) : il.Emit(OpCodes.Ldlen) : il.Emit(OpCodes.Brtrue, skip)
                il.Emit(OpCodes.Ldarg, CShort(i + first)) : il.Emit(OpCodes.Ldnull) : il.Emit(OpCodes.Callvirt, GetType([Delegate]).GetMethod("DynamicInvoke")) : il.Emit(OpCodes.Pop)
                il.MarkLabel(skip)
            Next
            ' Generic class definitions are excluded, since an open type cannot be created. Other
            ' classes are created through the public parameterless constructor from pass 2.
            If Classes.Contains(s.ReturnType) AndAlso Not s.ReturnType.IsGenericTypeDefinition Then
                il.Emit(OpCodes.Ldtoken, s.ReturnType) : il.Emit(OpCodes.Call, GetType(Type).GetMethod("GetTypeFromHandle"))
                il.Emit(OpCodes.Call, GetType(Activator).GetMethod("CreateInstance", {GetType(Type)})) : il.Emit(OpCodes.Castclass, s.ReturnType)
            ElseIf s.ReturnType Is GetType(IEnumerator) Then ' an empty collection: For Each over Application.Current.Windows
                ' An empty Object array's enumerator, so a For Each over the result runs zero
                ' times.
                il.Emit(OpCodes.Ldc_I4_0) : il.Emit(OpCodes.Newarr, GetType(Object)) : il.Emit(OpCodes.Callvirt, GetType(IEnumerable).GetMethod("GetEnumerator"))
            ElseIf s.ReturnType IsNot GetType(Void) Then
                ' An unassigned local of the return type gives 0, Nothing or a zeroed struct.
                il.DeclareLocal(s.ReturnType) : il.Emit(OpCodes.Ldloc_0)
            End If
        End If
        ' Every constructor and non-interface method ends here, after any work emitted above.
        il.Emit(OpCodes.Ret)
    End Sub

    ''' <summary>Signatures as System.Type; before Types is set, only notes the value types wanted.</summary>
    Private Class SigProvider
        Implements ISignatureTypeProvider(Of Type, Type())
        ''' <summary>
        ''' Nothing during pass 1 and set by Build before pass 3, which switches the mode of
        ''' GetTypeFromReference.
        ''' </summary>
        Public Types As Dictionary(Of String, TypeBuilder)
        ''' <summary>
        ''' Keys of referenced types that signatures mark as value types.
        ''' </summary>
        Public ReadOnly ValueTypes As New HashSet(Of String)
        Public Local As HashSet(Of String)

        Public Function GetTypeFromReference(reader As MetadataReader, handle As TypeReferenceHandle, rawTypeKind As Byte) As Type Implements ISimpleTypeProvider(Of Type).GetTypeFromReference
            Dim k = Key(reader, handle)
            If Types Is Nothing Then
                ' Pass 1 only records the key. The returned Object is never used.
                If k IsNot Nothing AndAlso rawTypeKind = SignatureTypeKind.ValueType Then ValueTypes.Add(k)
                Return GetType(Object)
            End If
            If k IsNot Nothing Then Return Types(k)
            ' Other assemblies' types only from the framework: the stand-ins' members name no others.
            Dim tr = reader.GetTypeReference(handle)
            ' Nested types from other assemblies, and types with other scopes, become Object.
            If tr.ResolutionScope.Kind <> HandleKind.AssemblyReference Then Return GetType(Object)
            Dim ar = reader.GetAssemblyReference(CType(tr.ResolutionScope, AssemblyReferenceHandle))
            ' Types from the folder's own assemblies become Object. Their full names are not
            ' needed for the built members.
            If Local.Contains(reader.GetString(ar.Name)) Then Return GetType(Object)
            ' An assembly-qualified name built from the reference: its version, plus its public
            ' key or token bytes written as hex. Type.GetType gives Nothing when it cannot load
            ' the type.
            Dim t = Type.GetType(reader.GetString(tr.Namespace) & "." & reader.GetString(tr.Name) & ", " & reader.GetString(ar.Name) & ", Version=" & ar.Version.ToString() &
                                   ", Culture=neutral, PublicKeyToken=" & String.Concat(reader.GetBlobBytes(ar.PublicKeyOrToken).Select(Function(b) b.ToString("x2"))))
            Return If(t, GetType(Object))
        End Function
        Public Function GetTypeFromDefinition(reader As MetadataReader, handle As TypeDefinitionHandle, rawTypeKind As Byte) As Type Implements ISimpleTypeProvider(Of Type).GetTypeFromDefinition
            Return GetType(Object)
        End Function
        Public Function GetPrimitiveType(typeCode As PrimitiveTypeCode) As Type Implements ISimpleTypeProvider(Of Type).GetPrimitiveType
            ' Each PrimitiveTypeCode name matches a System type, e.g. Int32 gives "System.Int32".
            Return Type.GetType("System." & typeCode.ToString())
        End Function
        Public Function GetTypeFromSpecification(reader As MetadataReader, genericContext As Type(), handle As TypeSpecificationHandle, rawTypeKind As Byte) As Type Implements ISignatureTypeProvider(Of Type, Type()).GetTypeFromSpecification
            ' Nested specifications decode through this same provider and the same generic
            ' context.
            Return reader.GetTypeSpecification(handle).DecodeSignature(Me, genericContext)
        End Function
        Public Function GetGenericInstantiation(genericType As Type, typeArguments As ImmutableArray(Of Type)) As Type Implements IConstructedTypeProvider(Of Type).GetGenericInstantiation
            ' Only type definitions can be instantiated. An Object produced from an unresolved
            ' generic type stays Object.
            If Not genericType.IsGenericTypeDefinition Then Return GetType(Object)
            Try
                Return genericType.MakeGenericType(typeArguments.ToArray())
            Catch ex As ArgumentException ' Object in place of a type argument that must be a struct
                Return GetType(Object)
            End Try
        End Function
        Public Function GetGenericTypeParameter(genericContext As Type(), index As Integer) As Type Implements ISignatureTypeProvider(Of Type, Type()).GetGenericTypeParameter
            ' Without a context, as in pass 1 or for non-generic parents, a type parameter becomes
            ' Object.
            Return If(genericContext Is Nothing, GetType(Object), genericContext(index))
        End Function
        Public Function GetGenericMethodParameter(genericContext As Type(), index As Integer) As Type Implements ISignatureTypeProvider(Of Type, Type()).GetGenericMethodParameter
            ' Always Object, since AddMember defines no generic methods.
            Return GetType(Object)
        End Function
        Public Function GetSZArrayType(elementType As Type) As Type Implements ISZArrayTypeProvider(Of Type).GetSZArrayType
            Return elementType.MakeArrayType()
        End Function
        Public Function GetArrayType(elementType As Type, shape As ArrayShape) As Type Implements IConstructedTypeProvider(Of Type).GetArrayType
            ' Only the rank is kept. Bounds and sizes in the shape are dropped.
            Return elementType.MakeArrayType(shape.Rank)
        End Function
        Public Function GetByReferenceType(elementType As Type) As Type Implements IConstructedTypeProvider(Of Type).GetByReferenceType
            Return elementType.MakeByRefType()
        End Function
        Public Function GetPointerType(elementType As Type) As Type Implements IConstructedTypeProvider(Of Type).GetPointerType
            Return elementType.MakePointerType()
        End Function
        Public Function GetPinnedType(elementType As Type) As Type Implements ISignatureTypeProvider(Of Type, Type()).GetPinnedType
            ' Pinning only matters for locals, and the built members have none of interest.
            Return elementType
        End Function
        Public Function GetModifiedType(modifier As Type, unmodifiedType As Type, isRequired As Boolean) As Type Implements ISignatureTypeProvider(Of Type, Type()).GetModifiedType
            ' Modifiers are dropped, leaving just the underlying type in the member's signature.
            Return unmodifiedType
        End Function
        Public Function GetFunctionPointerType(signature As MethodSignature(Of Type)) As Type Implements ISignatureTypeProvider(Of Type, Type()).GetFunctionPointerType
            ' Function pointer types are given as IntPtr, which has the same size.
            Return GetType(IntPtr)
        End Function
    End Class
End Module
