/*
 * Maps types in this program's assembly, the CALRAREN assembly and the SpreadBandit assembly to
 * and from data contract names built from their CLR namespaces. TryResolveType writes such a type
 * as the standard data contract prefix plus its CLR namespace, with the rest of its full name as
 * the type name. ResolveName reverses this: it strips the prefix, picks an assembly by the second
 * namespace segment and looks the type up there. Other types, and names that resolve to nothing,
 * go to the resolver passed in.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security;
using System.Xml;

namespace BRINENOR.GK3 {
	[SuppressUnmanagedCodeSecurity]
	sealed class GKDataContractResolver : DataContractResolver {
		const string DataContractNamespace = "http://schemas.datacontract.org/2004/07/";

		/// <summary>
		/// The typeof reference makes the runtime load the SpreadBandit assembly if it is not
		/// loaded yet.
		/// </summary>
		Assembly GetOrLoadSpreadBanditAssembly() {
			return typeof(BRINENOR.SpreadBandit.SpreadInstrument).Assembly;
		}

		/// <summary>
		/// Returns null when no loaded assembly defines SpreadInstrument, so the comparison in
		/// TryResolveType is then false.
		/// </summary>
		Assembly GetSpreadBanditAssemblyIfLoaded () {
			return AppDomain.CurrentDomain.GetAssemblies()
				.FirstOrDefault(x => x.GetType("BRINENOR.SpreadBandit.SpreadInstrument") != null);
		}

		/// <summary>
		/// Example: namespace ending "BRINENOR.GKImpl" with name "Foo" is looked up as
		/// "BRINENOR.CALRAREN.Foo" in the CALRAREN assembly. Unknown prefixes, assemblies or types go to
		/// the default resolver.
		/// </summary>
		public override Type ResolveName (string typeName, string typeNamespace, Type declaredType, DataContractResolver knownTypeResolver) {
			if ( typeName == null )
				throw new ArgumentNullException("typeName");
			if ( typeNamespace == null )
				throw new ArgumentNullException("typeNamespace");

			if ( typeNamespace.StartsWith(DataContractNamespace, StringComparison.InvariantCulture) ) {
				// A delimiter and typeName are always appended, so parts has at least two entries
				// and parts[1] exists.
				string fullTypeName = typeNamespace.Substring(DataContractNamespace.Length) + Type.Delimiter + typeName;
				string[] parts = fullTypeName.Split(Type.Delimiter);
				Assembly assembly = null;
				switch ( parts[0] ) {
				case "BRINENOR":
					// Only a first segment of BRINENOR with one of these four second segments
					// selects an assembly; any other case leaves assembly null and falls through
					// to the default resolver.
					switch ( parts[1] ) {
					case "GK3":
						assembly = typeof(Program).Assembly;
						break;
					case "CALRAREN":
						assembly = typeof(BRINENOR.CALRAREN.Core).Assembly; // CALRAREN
						break;
					case "GKImpl":
						assembly = typeof(BRINENOR.CALRAREN.Core).Assembly; // CALRAREN
						fullTypeName = fullTypeName.Replace("GKImpl", "CALRAREN");
						break;
					case "SpreadBandit":
						assembly = GetOrLoadSpreadBanditAssembly();
						break;
					}
					break;
				}

				// For the retry, dots in typeName become '+', the separator Assembly.GetType
				// expects between an outer and a nested type.
				if ( assembly != null ) {
					// Where the serializer names a type itself, without asking TryResolveType, a
					// nested type is written Outer.Inner.
					Type type = assembly.GetType(fullTypeName, false)
						?? assembly.GetType(typeNamespace.Substring(DataContractNamespace.Length) + Type.Delimiter + typeName.Replace(Type.Delimiter, '+'), false);
					if ( type != null )
						return type;
				}
			}

			// fall back to default implementation
			return knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, null);
		}

		public override bool TryResolveType (Type type, Type declaredType, DataContractResolver knownTypeResolver, out XmlDictionaryString typeName, out XmlDictionaryString typeNamespace)
		{
			// Any type from these three assemblies is named here, with or without a DataContract
			// attribute.
			if ( type.Assembly == Assembly.GetExecutingAssembly()
					|| type.Assembly == typeof(BRINENOR.CALRAREN.Core).Assembly
					|| type.Assembly == GetSpreadBanditAssemblyIfLoaded()
			   ) {
				var dictionary = new XmlDictionary();
				var fullName = type.Namespace;
				// For a nested type FullName is "NS.Outer+Inner", so the name becomes
				// "Outer+Inner", which ResolveName's first lookup finds unchanged.
				typeName = dictionary.Add(type.FullName.Substring(fullName.Length + 1));
				typeNamespace = dictionary.Add(DataContractNamespace + fullName);
				return true;
			}
			// fall back to default implementation
			return knownTypeResolver.TryResolveType(type, declaredType, knownTypeResolver, out typeName, out typeNamespace);
		}
	}
}
