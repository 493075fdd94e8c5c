using System;
using System.Resources;
namespace PRIRORIO.Enums {
    /// <summary>
    /// Class providing extensions to Enum object
    /// </summary>
    public static class EnumsExtensions     {
        /// <summary>
        /// Method to obtain the numeric value of Enum object. How using: MyEnum.ToValue()
        /// If value is null return value to null.
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Numeric value of Enum object</returns>
        public static int? ToValue(this Enum value)         {
            // Convert.ToInt32 throws OverflowException when the underlying value does not fit in
            // an int, for example a long-based enum member above int.MaxValue or a uint-based
            // member above 2147483647.
            return (value == null) ? null : (int?)Convert.ToInt32(value);
        }

        /// <summary>
        /// Method to obtain the numeric value of Enum object. How using: MyEnum.Value()
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Numeric value of Enum object</returns>
        public static int Value(this Enum value)        {
            // Unlike ToValue there is no null check here; Convert.ToInt32 on a null object returns
            // 0, so a null enum reads as 0 rather than failing.
            return Convert.ToInt32(value);
        }
        /// <summary>
        /// Method to obtain the value Enum object loacalized in the preferred language. How using: MyEnum.Localize(). 
        /// "enumNameType_MemberName" key is search in Resource
        /// example: AlertType_SOS 
        /// if key or resource not found then use enum member name
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Value of Enum object loacalized in the preferred language  from Resource</returns>
        public static string Localize(this Enum value, params string[] arg)         {
            ResourceManager rm = Resource.ResourceManager;
            try {
                // The key is the enum type's simple name without namespace, so two enums with the
                // same name in different namespaces share one resource entry. For flag
                // combinations ToString yields "A, B", which becomes part of the key as it stands.
                string text = rm.GetString(value.GetType().Name + "_" + value.ToString());
                if (text != null) {
                    // The resource text is used as a format string; a placeholder such as {1} with
                    // fewer args makes string.Format throw FormatException, which the catch below
                    // turns into the member-name fallback.
                    return string.Format(text, arg);
                }                
                // Second lookup uses the bare member name as key, and if that is also missing the
                // member name itself is returned after formatting.
                return GetString(value.ToString(), rm, arg);
            } catch(Exception) {
                // A null value throws NullReferenceException inside the try, and value.ToString()
                // here throws again, so a null enum is not handled by this catch.
                return GetString(value.ToString(), rm, arg);
            }
        }


        /// <summary>
        /// Method to obtain the value Icon of Enum object. How using: MyEnum.Icon(). 
        /// "enumNameType_MemberName_IconClass" key is search in Resource
        /// example: AlertType_SOS_IconClass 
        /// if key or resource not found then return key 
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Value of Enum object Icon from Resource</returns>
        public static string IconClass(this Enum value){
            ResourceManager rm = Resource.ResourceManager;
            // The key is built before the try so that the same key can be returned both when no
            // entry exists and when the lookup throws.
            string key = value.GetType().Name + "_" + value.ToString() + "_IconClass";
            try {
                var text = rm.GetString(key);
                if (text != null) {
                    return text;
                }
                // No formatting is applied to icon classes, so braces in the resource text are
                // returned unchanged.
                return key;
            } catch (Exception) {
                return key;
            }
        }
        /// <summary>
        /// Method to obtain the value Description of Enum object. How using: MyEnum.Description()
        /// "enumNameType_MemberName_Description" key is search in Resource
        /// example: AlertType_SOS_Description 
        /// if key or resource not found then use Method MyEnum.Localize()
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Value of Enum object Description from Resource</returns>
        public static string Description(this Enum value, params string[] arg)
        {
            ResourceManager rm = Resource.ResourceManager;
            try
            {
                string text = rm.GetString(value.GetType().Name + "_" + value.ToString() + "_Description");
                if (text != null)
                {
                    return string.Format(text, arg);
                }

                // A missing suffixed entry falls back to the plain display text, so Description,
                // Short and Abbreviation show the same text as Localize until their own entries
                // are added.
                return Localize(value, arg);
            }
            catch (Exception)
            {
                // The exception path skips Localize and goes straight to the bare member-name
                // lookup, so a bad format string in the suffixed entry never falls back to the
                // type-qualified entry.
                return GetString(value.ToString(), rm, arg);
            }
        }
        /// <summary>
        /// Method to obtain the value Short of Enum object. How using: MyEnum.Short()
        /// "enumNameType_MemberName_Short" key is search in Resource
        /// example: AlertType_SOS_Short 
        /// if key or resource not found then use Method MyEnum.Localize()
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Value of Enum object Short from Resource</returns>
        public static string Short(this Enum value, params string[] arg)
        {
            ResourceManager rm = Resource.ResourceManager;
            try
            {
                string text = rm.GetString(value.GetType().Name + "_" + value.ToString() + "_Short");
                if (text != null)
                {
                    return string.Format(text, arg);
                }

                return Localize(value, arg);
            }
            catch (Exception)
            {
                return GetString(value.ToString(), rm, arg);
            }
        }
        /// <summary>
        /// Method to obtain the value Abbreviation of Enum object. How using: MyEnum.Abbreviation()
        /// "enumNameType_MemberName_Abbreviation" key is search in Resource
        /// example: AlertType_SOS_Abbreviation 
        /// if key or resource not found then use Method MyEnum.Localize()
        /// </summary>
        /// <param name="value">Value Enum.</param>
        /// <returns>Value of Enum object Abbreviation from Resource</returns>
        public static string Abbreviation(this Enum value, params string[] arg)
        {
            ResourceManager rm = Resource.ResourceManager;
            try
            {
                string text = rm.GetString(value.GetType().Name + "_" + value.ToString() + "_Abbreviation");
                if (text != null)
                {
                    return string.Format(text, arg);
                }

                return Localize(value, arg);
            }
            catch (Exception)
            {
                return GetString(value.ToString(), rm, arg);
            }
        }
        /// <summary>
        /// Last-resort lookup: tries the given string as a key, else formats the string itself. If
        /// the string contains unmatched braces, the format in the catch throws out of this method
        /// to the caller.
        /// </summary>
        private static string GetString(string value, ResourceManager rm, params string[] arg) {
            try {
                var text = rm.GetString(value);
                if (text != null) {
                    return string.Format(text, arg);
                }
                // With no args, string.Format still parses braces, so a member name is returned as
                // is only because identifiers cannot contain braces.
                return string.Format(value, arg);
            } catch(Exception) {
                return string.Format(value, arg);
            }
        }

        //For Non generic version
        /// <summary>
        /// Method to obtain the value Localize of Enum Type. How using: EnumsExtensions.GetLocalize(Type, Value ).
        /// "enumNameType_MemberName" key is search in Resource
        /// example: AlertType_SOS (Value is string "SOS")
        /// if key or resource not found then return string value
        /// </summary>
        /// <param name="enumType">Enum Type.</param>
        /// <param name="value">Value Member</param>
        /// <returns>Value of Enum Type Localize from Resource</returns>
        public static string GetLocalize(Type enumType, string value, params string[] arg) {
            ResourceManager rm = Resource.ResourceManager;
            try {
                // Works from a member name string, so the value need not be a defined member of
                // enumType; any string forms a key the same way as Localize.
                var t = rm.GetString(enumType.Name + "_" + value.ToString());
                if (t != null) {
                    return string.Format(t, arg);
                }
                return GetString(value.ToString(), rm, arg);
            } catch (Exception) {
                return GetString(value.ToString(), rm, arg);
            }
        }
        /// <summary>
        /// Method to obtain the value IconClass of Enum Type. How using: EnumsExtensions.GetIconClass( Type, Value ).
        /// "enumNameType_MemberName_IconClass" key is search in Resource
        /// example: AlertType_SOS_IconClass (Value is string "SOS")
        /// if key or resource not found then return key
        /// </summary>
        /// <param name="enumType">Enum Type.</param>
        /// <param name="value">Value Member</param>
        /// <returns>Value of Enum Type Icon from Resource</returns>
        public static string GetIconClass(Type enumType, string value) {
            ResourceManager rm = Resource.ResourceManager;
            // Same key shape as IconClass, so both produce identical results for the same type and
            // member name.
            string key = enumType.Name + "_" + value.ToString() + "_IconClass";
            try {
                var t = rm.GetString(key);
                if (t != null) {
                    return t;
                }
                return key;
            } catch (Exception) {
                return key;
            }
        }
    }
}
