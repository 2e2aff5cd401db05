/*
 * Calls into assemblies by name through reflection. Invoke loads an assembly from a path, the
 * current directory or the GAC_MSIL folder, and finds a type in it. It then creates an instance,
 * reads or writes a field or property, or calls a method, and returns the result. Each stage is
 * cached in static Hashtables keyed by strings built from the assembly, class and member names, so
 * later calls skip loading and member lookup. Instances created for instance members are kept and
 * reused by default. LastParameterSet exposes the arguments of the latest call, and DebugLog
 * output is written only when a registry flag, read on the first call, is true.
 */
using System;
using Microsoft.Win32;
using System.IO;
using System.Reflection;
using System.Collections;

namespace IXVEVO.SupportFramework.Shared
{
    class DynamicInvoke
    {
        #region Members

        /// <summary>
        /// Read lazily on the first Invoke and then kept for the life of the process.
        /// </summary>
        private static int debugLogFlag = 0; // 1 means true; -1 means false and 0 means uninitialized

        /// <summary>
        /// Keyed by the assemblyName string exactly as the caller passed it.
        /// </summary>
        private static Hashtable AssemblyReferences = new Hashtable();
        /// <summary>
        /// Keyed by assemblyName + "_" + className.
        /// </summary>
        private static Hashtable ClassReferences = new Hashtable();
        /// <summary>
        /// Holds the first instance created for each class key. The shown code never replaces or
        /// removes an entry.
        /// </summary>
        private static Hashtable ClassInstanceReferences = new Hashtable(); // Will handle reuseInstance on/off
        /// <summary>
        /// Keyed by assembly, class, member name, argument count and argument type names, so one
        /// member called with different argument types gets separate entries.
        /// </summary>
        private static Hashtable MemberReferences = new Hashtable();

        #endregion

        #region Properties

        /// <summary>
        /// The argument array passed to the member on the latest Invoke. It is empty for null args,
        /// the array itself when args is an array, and a one-element wrapper otherwise.
        /// </summary>
        public static object[] LastParameterSet
        {
            get;
            set;
        }

        #endregion

        #region Class instance methods

        private static string GetGacFile(string assemblyName)
        {
            string result = string.Empty;
            try
            {
                // Lower-cased, so the file names built below are lower-case. Windows paths ignore
                // case.
                assemblyName = assemblyName.ToLower();
                string path = Environment.ExpandEnvironmentVariables(@"%windir%\assembly\GAC_MSIL\");
                string gacPath = path + assemblyName;
                string[] gacDataSrc = null;

                if (Directory.Exists(gacPath))
                {
                    gacDataSrc = Directory.GetDirectories(gacPath);
                }
                if (gacDataSrc == null)
                {
                    if (assemblyName.EndsWith(".dll") || assemblyName.EndsWith(".exe"))
                    {
                        // Retries without the extension, because GAC folders are named after the
                        // simple assembly name.
                        assemblyName = assemblyName.Substring(0, assemblyName.LastIndexOf("."));
                        gacPath = path + assemblyName;
                        gacDataSrc = Directory.GetDirectories(gacPath);
                    }
                }
                if (gacDataSrc != null)
                {
                    Version assemblyVersion = new Version("0.0.0.0");
                    for (int i = 0; i < gacDataSrc.Length; i++)
                    {
                        string physicalDir = gacDataSrc[i].Substring(gacDataSrc[i].LastIndexOf(@"\") + 1);
                        // The part of the folder name before the first underscore is parsed as a
                        // Version. A name without one throws, which lands in the catch, and the
                        // result found so far is returned.
                        Version dir_version = new Version(physicalDir.Substring(0, physicalDir.IndexOf("_")));
                        if (dir_version > assemblyVersion)
                        {
                            // we use the current dll
                            assemblyVersion = dir_version;
                            result = gacPath + @"\" + physicalDir + @"\" + assemblyName + ".dll";
                            if (!File.Exists(result))
                            {
                                result = gacPath + @"\" + physicalDir + @"\" + assemblyName + ".exe";
                            }
                            if (!File.Exists(result))
                            {
                                result = string.Empty;
                            }
                        }
                        dir_version = null;
                    }
                    assemblyVersion = null;
                }
            }
            catch (Exception ex) { if (debugLogFlag == 1) { DebugLog.debugMessage("GetGacFile exception: " + ex.Message); } }
            return result;
        }

        /// <summary>
        /// Fallback overload match, used when GetMethod finds no exact signature. It returns the
        /// first public method with the right name and parameter count whose parameters each accept
        /// the matching argument type. A null argument is marked by the by-ref Object type from
        /// Invoke; it matches any reference-type or Nullable&lt;T&gt; parameter but no plain value
        /// type. Example: args ("a", null) match M(object, int?) but not M(string, int).
        /// </summary>
        private static MethodInfo FindMethod(Type classType, string memberName, Type[] argTypes)
        {
            foreach (MethodInfo m in classType.GetMethods())
            {
                if (m.Name != memberName) continue;
                ParameterInfo[] ps = m.GetParameters();
                if (ps.Length != argTypes.Length) continue;
                bool ok = true;
                for (int i = 0; i < ps.Length && ok; i++)
                {
                    Type pt = ps[i].ParameterType;
                    ok = argTypes[i] == typeof(Object).MakeByRefType()
                        ? (!pt.IsValueType || Nullable.GetUnderlyingType(pt) != null)
                        : pt.IsAssignableFrom(argTypes[i]);
                }
                if (ok) return m;
            }
            return null;
        }

        /// <summary>
        /// Resolves assemblyName and className, then acts on memberName. A null or empty name, or
        /// one equal to className, means construct. Otherwise the member's kind decides whether to
        /// read or write a field or property or to call a method. It returns the created object,
        /// the field or property value, or the method's return value. It returns null when the
        /// assembly, type or member cannot be found. classObject supplies the target instance; when
        /// it is null and reuseInstance is true, an instance cached by an earlier call is used.
        /// </summary>
        public static object Invoke(string assemblyName
                                    , string className
                                    , string memberName = null
                                    , object args = null
                                    , object classObject = null
	                                , bool reuseInstance = true)
        {
            if (debugLogFlag == 0)
            {
                // On 64-bit Windows, detected by a SysWOW64 copy of regsvr32.exe, the value is
                // read through the Wow6432Node view. A missing value counts as false.
                debugLogFlag = Convert.ToBoolean(Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\" + (File.Exists(Environment.GetEnvironmentVariable("SystemDrive") + @"\windows\syswow64\regsvr32.exe") ? @"Wow6432Node\" : string.Empty) + @"MellaDor\DORDALIOTest\DynamicInvoke", "debug", "false")) ? 1 : -1;
            }
            string prefix = "DynamicInvoke.Invoke: ";

            // For performance reasons...
            if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " entered", DebugLog.IndentType.Indent); }

            bool isField = false;
            bool isProperty = false;
            bool isMethod = false;
            bool isConstructor = false;
            bool mayRequireInstantiation = false;

            Assembly asm = null;
            Type classType = null;
            FieldInfo fi = null;
            PropertyInfo pi = null;
            MethodInfo mi = null;

            // Key for ClassReferences and ClassInstanceReferences.
            string uniqueClassName = assemblyName + "_" + className;

            Type[] argTypes = new Type[0];

            if (args == null)
            {
                LastParameterSet = new Object[0];
            }
            else
            {
                // Arrays are taken as the full argument list. Any other value is taken as a single
                // argument.
                if (args.GetType().BaseType.Name == "Array")
                {
                    LastParameterSet = (Object[])args;
                    argTypes = new Type[LastParameterSet.Length];
                    for (int i = 0; i < argTypes.Length; i++)
                    {
                        if (LastParameterSet[i] == null)
                        {
                            // A null argument has no runtime type, so the by-ref Object type marks
                            // it. FindMethod recognises that marker.
                            argTypes[i] = typeof(Object).MakeByRefType();
                        }
                        else
                        {
                            argTypes[i] = LastParameterSet[i].GetType();
                        }
                    }
                }
                else
                {
                    LastParameterSet = new Object[] { args };
                    argTypes = new Type[] { args.GetType() };
                }
            }

            // Example: assembly Foo, class Bar.Baz and member Run with args (1, "x") give
            // Foo_Bar.Baz_Run_2_System.Int32,System.String.
            string memberName_obsoleteFullKey = assemblyName + "_" + className + "_" + memberName + "_" + argTypes.Length + "_" + string.Join<Type>(",", argTypes);

            // 1. Check if the class type is already available... Get it
            if (ClassReferences.ContainsKey(uniqueClassName))
            {
                classType = (Type)ClassReferences[uniqueClassName];
            }
            else
            {
                // 2. if the class type is not retrieved from the local collection; 
                // need to load the module/load assembly first...
                if (AssemblyReferences.ContainsKey(assemblyName))
                {
                    // The assembly is already available in the local collection
                    asm = (Assembly)AssemblyReferences[assemblyName];
                }
                else
                {
                    // load assembly 
                    if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " attempting to load " + assemblyName + " from local path"); }
                    if (File.Exists(assemblyName))
                    {
                        // file may exist with its relative or full path name
                        asm = Assembly.LoadFrom(assemblyName);
                    }
                    else if (File.Exists(assemblyName + ".dll"))
                    {
                        // DLL file may reside in its current directory
                        asm = Assembly.LoadFrom(assemblyName + ".dll");
                    }
                    else if (File.Exists(assemblyName + ".exe"))
                    {
                        // EXE file may reside in its current directory
                        asm = Assembly.LoadFrom(assemblyName + ".exe");
                    }
                    else
                    {
                        if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + assemblyName + " not found at local path, attempting to load from GAC_MSIL"); }
                        string gacDLL = DynamicInvoke.GetGacFile(assemblyName);
                        if (gacDLL != string.Empty)
                        {
                            asm = Assembly.LoadFrom(gacDLL);
                        }
                    }
                }
                if (asm == null)
                {
                    // For performance reasons...
                    if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + assemblyName + " is not loaded. Returning null", DebugLog.IndentType.Outdent); }
                    return null;
                }
                // The assembly is cached only after a successful load, so a failed lookup is tried
                // again on the next call.
                if (!AssemblyReferences.ContainsKey(assemblyName))
                {
                    AssemblyReferences.Add(assemblyName, asm);
                }

                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + "Getting class type " + className); }
                // GetType with false returns null instead of throwing. className must be the
                // namespace-qualified type name.
                classType = asm.GetType(className, false);
            }
            if (classType == null)
            {
                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + className + " is not present in " + assemblyName + ". Returning null", DebugLog.IndentType.Outdent); }
                return null;
            }
            // Save Type for quicker type lookup for the next call
            if (!ClassReferences.ContainsKey(uniqueClassName))
            {
                ClassReferences.Add(uniqueClassName, classType);
            }

            // 2. if the memberRef is retrieved from the local collection, no need to use reflection to search for it on object...
            if (MemberReferences.ContainsKey(memberName_obsoleteFullKey))
            {
                // The cached entry's runtime type name decides its kind. It matches reflection
                // types whose names contain FieldInfo, PropertyInfo or MethodInfo, such as
                // RuntimeMethodInfo. Constructors are never cached here.
                if (MemberReferences[memberName_obsoleteFullKey].GetType().Name.Contains("FieldInfo"))
                {
                    fi = (FieldInfo)MemberReferences[memberName_obsoleteFullKey];
                    isField = true;
                }
                else if (MemberReferences[memberName_obsoleteFullKey].GetType().Name.Contains("PropertyInfo"))
                {
                    pi = (PropertyInfo)MemberReferences[memberName_obsoleteFullKey];
                    isProperty = true;
                }
                else if (MemberReferences[memberName_obsoleteFullKey].GetType().Name.Contains("MethodInfo"))
                {
                    mi = (MethodInfo)MemberReferences[memberName_obsoleteFullKey];
                    isMethod = true;
                }
            }
            else
            {
                // In this scenario, caller trying to instantiate the class without explicitly specifying the member name by "null" or the member name being the same as class name...
                if (string.IsNullOrEmpty(memberName) || (!string.IsNullOrEmpty(memberName) && memberName == className))
                {
                    if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + "Constructor is being called for class " + className); }
                    isConstructor = true;
                    mayRequireInstantiation = true;
                }
                else
                {
                    if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + "Getting member " + memberName + " from " + className); }
                    // GetMember returns public static and instance members. Only the first match's
                    // kind is used.
                    MemberInfo[] memberInfo = classType.GetMember(memberName);
                    if (memberInfo.Length > 0)
                    {
                        switch (memberInfo[0].MemberType)
                        {
                            case MemberTypes.Field:
                                fi = classType.GetField(memberName);
                                isField = true;
                                MemberReferences.Add(memberName_obsoleteFullKey, fi);
                                break;
                            case MemberTypes.Property:
                                // To avoid MethodInfo referenced by the PropertyInfo to be null; argTypes[] should be known to the bind API
                                // Spent great time for troubleshooting here and this implementation works...    
                                pi = classType.GetProperty(memberName, argTypes);
                                // Falls back to a lookup by name alone when nothing matches the
                                // argument types. This happens, for example, with a plain property
                                // given a value to set, whose argument is not an index parameter.
                                if (pi == null)
                                {
                                    pi = classType.GetProperty(memberName);
                                }
                                isProperty = true;
                                MemberReferences.Add(memberName_obsoleteFullKey, pi);
                                break;
                            case MemberTypes.Method:
                                // To avoid MethodInfo referenced by the PropertyInfo to be null; argTypes[] should be known to the bind API
                                // Spent great time for troubleshooting here and this implementation works...
                                mi = classType.GetMethod(memberName, argTypes);
                                // Lookup order is the exact signature, then FindMethod's looser
                                // match, then the name alone. The name-only GetMethod throws
                                // AmbiguousMatchException when the name is overloaded.
                                if (mi == null)
                                {
                                    mi = FindMethod(classType, memberName, argTypes);
                                }
                                if (mi == null)
                                {
                                    mi = classType.GetMethod(memberName);
                                }
                                isMethod = true;
                                MemberReferences.Add(memberName_obsoleteFullKey, mi);
                                break;
                        }
                    }
                }
            }
            if (fi == null && pi == null && mi == null && !isConstructor)
            {
                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + memberName + " is not present in " + className + ". Returning null", DebugLog.IndentType.Outdent); }
                return null;
            }
            // Static members need no instance. For a property, the public setter decides whether
            // it is static, or the getter when there is no public setter.
            if (!isConstructor)
            {
                if (isField)
                {
                    mayRequireInstantiation = !fi.IsStatic;
                }
                else if (isProperty)
                {
                    if (pi.GetSetMethod() != null)
                    {
                        mayRequireInstantiation = !pi.GetSetMethod().IsStatic;
                    }
                    else
                    {
                        mayRequireInstantiation = !pi.GetGetMethod().IsStatic;
                    }
                }
                else if (isMethod)
                {
                    mayRequireInstantiation = !mi.IsStatic;
                }
            }
            // Enum case...
            if (mayRequireInstantiation)
            {
                // Do we have previously instantiated class object for us?
                if (reuseInstance && classObject == null && ClassInstanceReferences.ContainsKey(uniqueClassName))
                {
                    classObject = ClassInstanceReferences[uniqueClassName];
                }

                // Not instantiated yet? Either by user or even by us on the past call...
                if (classObject == null)
                {
                    // For performance reasons...
                    if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " instantiating " + className); }
                    // For a constructor call, the arguments go to a matching constructor. In all
                    // other cases, and always for enums, the parameterless constructor is used,
                    // which for an enum gives its zero value.
                    classObject = Activator.CreateInstance(classType, isConstructor && !classType.IsEnum ? LastParameterSet : null);
                    // An enum value is then replaced by parsing args as its name or number.
                    // Example: args "Red" gives that member. args must be a string on this path.
                    if (args != null && classType.BaseType.ToString() == "System.Enum")
                    {
                        classObject = Enum.Parse(classType, (string)args);
                    }
                    // This class level implementation can be used across various appliation domains w/ newer objects! 
                    if (classObject != null && !ClassInstanceReferences.ContainsKey(uniqueClassName))
                    {
                        // Only the first instance per class key is cached, including one built
                        // from constructor arguments, so later reusing calls get that object.
                        ClassInstanceReferences.Add(uniqueClassName, classObject);
                    }
                }
            }

            if (isConstructor)
            {
                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " returning instantiated " + className, DebugLog.IndentType.Outdent); }
                // When reuseInstance is true and an instance is already cached, that cached object
                // is returned and no new one is constructed.
                return classObject;
            }
            if (isField)
            {
                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " setting value for field " + memberName + " and returning its value", DebugLog.IndentType.Outdent); }
                // args is assigned to the field as a whole, so an array args stores the array
                // itself. The value read back is returned.
                if (args != null)
                {
                    fi.SetValue(classObject, args);
                }
                return fi.GetValue(classObject);
            };
            if (isProperty)
            {
                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " setting value for property " + memberName + " and returning its value", DebugLog.IndentType.Outdent); }
                if (args != null)
                {
                    // The new property value is the first element of args, cast to an object
                    // array.
                    pi.SetValue(classObject, ((object[])args)[0]);
                }
                return pi.GetValue(classObject);
            }
            if (isMethod)
            {
                // For performance reasons...
                if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " calling method " + memberName + " and returning", DebugLog.IndentType.Outdent); }
                // Arguments come from LastParameterSet. For a static method the target object is
                // ignored.
                return mi.Invoke(classObject, LastParameterSet);
            }
            // For performance reasons...
            if (debugLogFlag == 1) { DebugLog.debugMessage(prefix + " returning null", DebugLog.IndentType.Outdent); }
            return null;
        }

        #endregion
    }
}
