/*
 * Wraps XmlSerializer with a static registry of extra types, so that derived types can be written
 * and read. Init sets the assemblies to search, and Register records the derived types of given
 * base types under a type to serialize. GetSerializer gathers those types through the registry and
 * caches the serializer it builds with them. The string and file helpers use these serializers and
 * report failures as ThrowExceptions directs.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Schema;
using System.Xml.Serialization;

using Microsoft.VisualBasic;
using pelnevio.Common.Logging;
using NLog;

namespace pelnevio.Common.Utilities
{
	public static class XMLHelper
	{
		/// <summary>
		/// Assemblies searched for derived types. This is null until Init runs, and each
		/// Register&lt;TypeToSerialize&gt; call adds its type's assembly.
		/// </summary>
		private static HashSet<Assembly> _SerializationAssemblies;
		private static Dictionary<System.Type, HashSet<System.Type>> _BaseTypeRegister;
		/// <summary>
		/// Serializers built with extra types, keyed by the type they serialize; the register is
		/// emptied whenever a type is registered.
		/// </summary>
		private static Dictionary<System.Type, XmlSerializer> _SerializerRegister;

		private static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());

		/// <summary>
		/// When false, the string and file helpers keep the exception in
		/// Helpers.LastUtilityException and return null, default or false instead of throwing
		/// UtilityException; SaveAsXMLFile never rethrows either way.
		/// </summary>
		public static bool ThrowExceptions = true;

		/// <summary>
		/// Replaces the searched assemblies with a copy of the list, which drops any added by
		/// earlier Register calls; registered types stay. Must precede
		/// Register&lt;TypeToSerialize&gt;(params Type[]).
		/// </summary>
		public static void Init(IEnumerable<Assembly> assemblies)
		{
			_SerializationAssemblies = new HashSet<Assembly>(assemblies);
		}

		private static Dictionary<System.Type, HashSet<System.Type>> BaseTypeRegister
		{
			get
			{
				if (_BaseTypeRegister == null)
				{
					_BaseTypeRegister = new Dictionary<System.Type, HashSet<System.Type>>();
				}

				return _BaseTypeRegister;
			}
		}

		/// <summary>
		/// Returns true only when t is added. forType gets a set even when t is rejected, so
		/// FindRegisteredTypes can then match it exactly and get an empty set.
		/// </summary>
		private static bool RegisterType(System.Type t, System.Type forType)
		{
			try
			{
				if (false == BaseTypeRegister.ContainsKey(forType))
				{
					BaseTypeRegister[forType] = new HashSet<System.Type>();
				}

				// IsPublic is false for every nested type, hence the IsNestedPublic check;
				// XmlSerializer handles only public types.
				if (t.IsPublic || (t.IsNested && t.IsNestedPublic))
				{
					BaseTypeRegister[forType].Add(t);
					// The whole cache is emptied, because GetExtraTypes also draws on base-type
					// keys and on registered types' own sets, so any cached serializer may depend
					// on this set.
					SerializerRegister.Clear();
					return true;
				}
			}
			catch (Exception ex)
			{
				log.Error(ex, "Error while registering Type");
			}

			return false;
		}

		private static Dictionary<System.Type, XmlSerializer> SerializerRegister
		{
			get
			{
				if (_SerializerRegister == null)
				{
					_SerializerRegister = new Dictionary<System.Type, XmlSerializer>();
				}

				return _SerializerRegister;
			}
		}

		/// <summary>
		/// Registers under typeToSerialize each type FindDerivedTypes reports for each base type,
		/// in the given assemblies and the base types' own. It then repeats with each found type as
		/// its own target and base, searching _SerializationAssemblies. An exception is logged and
		/// ends that call's remaining work.
		/// </summary>
		private static void RegisterBaseTypes(System.Type typeToSerialize, IEnumerable<Assembly> assemblies, params object[] baseTypes)
		{
			try
			{
				var assembliesToSearch = new List<Assembly>(assemblies);
				// baseTypes is object[], so a non-Type element throws InvalidCastException here,
				// and the catch below logs it.
				foreach (System.Type t in baseTypes)
				{
					assembliesToSearch.Add(t.Assembly);
				}

				foreach (Assembly a in assembliesToSearch)
				{
					foreach (object baseType in baseTypes)
					{
						foreach (System.Type t in Helpers.FindDerivedTypes(a, (System.Type)baseType))
						{
							RegisterType(t, typeToSerialize);
							RegisterBaseTypes(t, _SerializationAssemblies, t);
						}
					}
				}
			}
			catch (Exception ex)
			{
				log.Error(ex, "Error while registering Type");
			}
		}

		/// <summary>
		/// Records BaseType itself, with no search for derived types and no need for Init.
		/// </summary>
		public static void Register<TypeToSerialize, BaseType>()
		{
			RegisterType(typeof(BaseType), typeof(TypeToSerialize));
		}

		/// <summary>
		/// Throws unless Init has run. With no base types nothing is registered, though the type's
		/// assembly is still added.
		/// </summary>
		public static void Register<TypeToSerialize>(params System.Type[] baseTypes)
		{
			if (_SerializationAssemblies == null)
			{
				throw new ArgumentException("XMLHelper was not Initialized");
			}

			_SerializationAssemblies.Add(typeof(TypeToSerialize).Assembly);
			RegisterBaseTypes(typeof(TypeToSerialize), _SerializationAssemblies, baseTypes);
		}

		/// <summary>
		/// Collects the types FindRegisteredTypes returns for typeToSerialize plus, by recursion,
		/// the extra types of each of those. For example, if Shape's set is {Circle} and Circle's
		/// set is {BigCircle}, the result for Shape holds both Circle and BigCircle.
		/// </summary>
		private static HashSet<System.Type> GetExtraTypes(System.Type typeToSerialize, HashSet<System.Type> foundTypes = null)
		{
			Helpers.Construct(typeToSerialize);

			// A copy, because FindRegisteredTypes returns the stored set, which UnionWith would
			// otherwise grow.
			var extraTypes = new HashSet<System.Type>(FindRegisteredTypes(typeToSerialize));

			var iteratedTypes = new HashSet<System.Type>(extraTypes);
			do
			{
				if (foundTypes == null)
				{
					foundTypes = new HashSet<System.Type>();
				}
				// Marking this type as visited stops a registered type that leads back to it from
				// recursing again.
				foundTypes.Add(typeToSerialize);

				// Enumerates the snapshot, because UnionWith grows extraTypes inside this loop and
				// changing a HashSet while enumerating it throws.
				foreach (System.Type t in iteratedTypes)
				{
					if (!foundTypes.Contains(t))
					{
						// Passing the shared visited set as foundTypes makes the inner call skip
						// types already visited, which bounds the recursion.
						foundTypes.Add(t);
						extraTypes.UnionWith(GetExtraTypes(t, foundTypes));
					}
				}

				if (iteratedTypes.Count < extraTypes.Count)
				{
					iteratedTypes = new HashSet<System.Type>(extraTypes);
				}
			}
			while (!(extraTypes.Count == iteratedTypes.Count));

			return extraTypes;
		}

		/// <summary>
		/// An exact key match wins. Otherwise the first key met in enumeration that typeToSerialize
		/// can be assigned to, such as a base class or interface, supplies its set; if there is
		/// none, a new empty set is used. The stored set itself is returned, not a copy.
		/// </summary>
		private static HashSet<System.Type> FindRegisteredTypes(System.Type typeToSerialize)
		{
			HashSet<System.Type> types = null;
			foreach (KeyValuePair<System.Type, HashSet<System.Type>> kv in BaseTypeRegister)
			{
				if (types == null && kv.Key.IsAssignableFrom(typeToSerialize))
				{
					types = kv.Value;
				}

				if (typeToSerialize.Equals(kv.Key))
				{
					types = kv.Value;
				}
			}

			if (types == null)
			{
				types = new HashSet<System.Type>();
			}

			return types;
		}

		/// <summary>
		/// Serializers built here with extra types are stored in SerializerRegister and reused;
		/// registering a new extra type clears the register.
		/// </summary>
		public static XmlSerializer GetSerializer(System.Type typeToSerialize)
		{
			if (!SerializerRegister.ContainsKey(typeToSerialize))
			{
				var extraTypes = GetExtraTypes(typeToSerialize);
				if (extraTypes.Count > 0)
				{
					var serializer = new XmlSerializer(typeToSerialize, extraTypes.ToArray());
					SerializerRegister[typeToSerialize] = serializer;
					return serializer;
				}

				// .NET reuses generated code for the XmlSerializer(Type) constructor but not for
				// the one taking extra types, so only the latter are cached; this plain serializer
				// is created anew on each call.
				return new XmlSerializer(typeToSerialize);
			}

			return SerializerRegister[typeToSerialize];
		}

		/// <summary>
		/// Any failure, a null obj included, is logged, kept in Helpers.LastUtilityException and
		/// returned as false. FileMode.Create empties an existing file first, so a failed write can
		/// leave the file empty or partial.
		/// </summary>
		public static bool SaveAsXMLFile(object obj, string fullPath)
		{
			try
			{
				var xs = GetSerializer(obj.GetType());
				using (var withBlock = new FileStream(fullPath, FileMode.Create))
				{
					xs.Serialize(withBlock, obj);
				}
				return true;
			}
			catch (Exception ex)
			{
				log.Warn(ex, "Error while saving to XML File");
				Helpers.LastUtilityException = ex;
				return false;
			}
		}

		/// <summary>
		/// Builds an uncached serializer with every type FindDerivedTypes returns for BaseType in
		/// the given assemblies and BaseType's own; the registers are neither read nor changed.
		/// </summary>
		public static XmlSerializer GetSerializer(System.Type TypeToSerialize, System.Type BaseType, IEnumerable<Assembly> Assemblies)
		{
			List<System.Type> types = new List<System.Type>();

			var assemblies = new List<Assembly>(Assemblies);
			assemblies.Add(BaseType.Assembly);

			foreach (var a in assemblies)
			{
				types.AddRange(Helpers.FindDerivedTypes(a, BaseType));
			}

			return new XmlSerializer(TypeToSerialize, types.ToArray());
		}

		/// <summary>
		/// Round-trips through XML with the serializer for the static type T, so a derived instance
		/// survives only if its type is registered for T. With ThrowExceptions false, a failed
		/// write gives null text, and the read turns that into default(T).
		/// </summary>
		public static T CloneViaXMLSerializer<T>(this T objectToClone)
		{
			return DeserializeFromString<T>(SerializeToString(objectToClone, GetSerializer(typeof(T))));
		}

		/// <summary>
		/// A null object gives an empty string, so null comes back only for a caught failure.
		/// </summary>
		public static string SerializeToString(object objectToSerialize)
		{
			try
			{
				if (objectToSerialize == null)
				{
					return "";
				}

				XmlSerializer w = GetSerializer(objectToSerialize.GetType());
				using (var outStream = new StringWriter())
				{
					w.Serialize(outStream, objectToSerialize);
					return outStream.ToString();
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in SerializeToString(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return null;
				}
			}
		}

		public static string SerializeToString<T>(T objectToSerialize, XmlSerializer serializer)
		{
			try
			{
				using (var outStream = new StringWriter())
				{
					serializer.Serialize(outStream, objectToSerialize);
					return outStream.ToString();
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in SerializeToString(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return null;
				}
			}
		}

		/// <summary>
		/// template only picks the serializer, through its runtime type; a null template or a
		/// failed cast to T is handled like a parse error.
		/// </summary>
		public static T DeserializeFromString<T>(object template, string stringToDeSerialize)
		{
			try
			{
				var xs = GetSerializer(template.GetType());
				using (TextReader r = new StringReader(stringToDeSerialize))
				{
					return (T)(xs.Deserialize(r));
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in DeserializeFromString(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return default(T);
				}
			}
		}

		public static T DeserializeFromString<T>(string stringToDeSerialize)
		{
			try
			{
				var xs = GetSerializer(typeof(T));
				using (TextReader r = new StringReader(stringToDeSerialize))
				{
					return (T)(xs.Deserialize(r));
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					log.Debug(stringToDeSerialize);
					throw new UtilityException("Exception in DeserializeFromString(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return default(T);
				}
			}
		}

		public static T DeserializeFromString<T>(string stringToDeSerialize, XmlSerializer serializer)
		{
			try
			{
				log.Trace("Deserializing:" + Environment.NewLine + stringToDeSerialize);
				using (TextReader r = new StringReader(stringToDeSerialize))
				{
					return (T)(serializer.Deserialize(r));
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in DeserializeFromString(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return default(T);
				}
			}
		}

		public static object DeserializeFromString(string stringToDeSerialize, XmlSerializer serializer, System.Type typeToDeserialize)
		{
			try
			{
				log.Trace("Deserializing:" + Environment.NewLine + stringToDeSerialize);
				using (TextReader r = new StringReader(stringToDeSerialize))
				{
					return serializer.Deserialize(r);
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in DeserializeFromString", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return null;
				}
			}
		}

		/// <summary>
		/// Without a serializer argument, a plain one for the runtime type is built, which leaves
		/// out registered extra types; pass GetSerializer's result to include them.
		/// </summary>
		public static bool SaveToFile(object ObjectToSave, string FilePath, XmlSerializer serializer = null)
		{
			try
			{
				if (serializer == null)
				{
					serializer = new XmlSerializer(ObjectToSave.GetType());
				}

				using (var fs = new FileStream(FilePath, FileMode.Create))
				{
					serializer.Serialize(fs, ObjectToSave);
				}

				return true;
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in SaveToFile", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return false;
				}
			}
		}

		/// <summary>
		/// Uses a plain serializer for T, with no registered extra types. A two-argument call whose
		/// first argument's static type is not object binds here rather than to the overload above.
		/// </summary>
		public static bool SaveToFile<T>(T ObjectToSave, string FilePath)
		{
			try
			{
				XmlSerializer xmlser = new XmlSerializer(typeof(T));
				using (var fs = new FileStream(FilePath, FileMode.Create))
				{
					xmlser.Serialize(fs, ObjectToSave);
				}

				return true;
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in SaveToFile(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return false;
				}
			}
		}

		/// <summary>
		/// FileStream given only a FileMode requests both read and write access, so a read-only
		/// file fails here but opens in the overload below.
		/// </summary>
		public static T LoadFromFile<T>(string FilePath)
		{
			try
			{
				var xs = GetSerializer(typeof(T));
				using (var fs = new FileStream(FilePath, FileMode.Open))
				{
					return (T)(xs.Deserialize(fs));
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in LoadFromFile(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return default(T);
				}
			}
		}

		public static T LoadFromFile<T>(string filePath, XmlSerializer serializer)
		{
			try
			{
				using (var fs = new FileStream(filePath, FileMode.Open, FileAccess.Read))
				{
					return (T)(serializer.Deserialize(fs));
				}
			}
			catch (Exception exception)
			{
				if (ThrowExceptions)
				{
					throw new UtilityException("Exception in LoadFromFile(Of T)", exception);
				}
				else
				{
					Helpers.LastUtilityException = exception;
					return default(T);
				}
			}
		}

		/// <summary>
		/// Prints each type's schemas to the console, built from a reflection mapping of that type
		/// alone with no registered extra types, and follows each schema with an empty line.
		/// </summary>
		public static void GenerateSchemas(IEnumerable<System.Type> types)
		{
			foreach (System.Type type in types)
			{
				XmlSchemas s = new XmlSchemas();
				XmlSchemaExporter exporter = new XmlSchemaExporter(s);
				XmlTypeMapping map = new XmlReflectionImporter().ImportTypeMapping(type);
				exporter.ExportTypeMapping(map);

				foreach (XmlSchema schema in s)
				{
					schema.Write(Console.Out);
					Console.WriteLine("");
				}
			}
		}
	}
}
