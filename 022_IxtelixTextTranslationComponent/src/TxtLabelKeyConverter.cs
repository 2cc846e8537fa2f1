/*
 * Lets designers and property grids read, write and rebuild TxtLabelKey values. ConvertFrom parses
 * a string of two integers, split by the culture's list separator, into a key. ConvertTo turns a
 * key into that same text, or into an InstanceDescriptor built on the (int, int) constructor so
 * designer code can recreate it. GetProperties exposes RecordNumber and Index as expandable
 * sub-properties. When one of them is edited, CreateInstance rebuilds the key from the dictionary
 * of property values. Cases the methods do not handle themselves go to the base TypeConverter.
 */
using System;
using System.Runtime.CompilerServices;
using Collections = System.Collections;
using ComponentModel = System.ComponentModel;
using Globalization = System.Globalization;
using Reflection = System.Reflection;

namespace Ixtelix.TextTranslation.Component {

    /// <summary>
    /// TxtLabelKeyオブジェクトを新たに定義するフォーマットに変換する機能を提供します。
    /// </summary>
    public class TxtLabelKeyConverter : ComponentModel.TypeConverter {

        /// <summary>
        /// TxtLabelKeyConverter クラスのインスタンスを初期化します。
        /// </summary>
        public TxtLabelKeyConverter() {
        }

        /// <summary>
        /// このコンバーターが指定した型から TxtLabelKeyオブジェクトへ変換できるかどうかを判断します。
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <param name="sourceType">変換されようとする型を表す<see cref="Type"/></param>
        /// <returns>sourceType 引数で与えられる型から変換できる場合は <see langword="true"/></returns>
        public override bool CanConvertFrom(ComponentModel.ITypeDescriptorContext context, Type sourceType) {
            // Strings are the only source type added here; the base check covers any others.
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        /// <summary>
        /// このコンバーターが TxtLabelKeyオブジェクトから 指定したフォーマットへ変換できるかどうかを判断します。
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <param name="destinationType">変換する型を示す<see cref="Type"/></param>
        /// <returns>destinationType 引数で与えられる型に変換できる場合は <see langword="true"/></returns>
        public override bool CanConvertTo(ComponentModel.ITypeDescriptorContext context, Type destinationType) {
            // Only InstanceDescriptor is added here; string output is already reported by the base
            // TypeConverter.
            return destinationType == typeof(ComponentModel.Design.Serialization.InstanceDescriptor) || base.CanConvertTo(context, destinationType);
        }

        /// <summary>
        /// 指定した値を TxtLabelKeyオブジェクトに変換します。 
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <param name="culture">変換を制御するカルチャを表す<see cref="Globalization.CultureInfo"/></param>
        /// <param name="value">変換する<see cref="Object"/></param>
        /// <returns>value パラメーターの変換に使われる<see cref="Object"/>。</returns>
        public override object ConvertFrom(ComponentModel.ITypeDescriptorContext context, Globalization.CultureInfo culture, object value) {
            object result;
            // A null value or a non-string value goes to the base converter.
            string text = value as string;
            if (text == null) {
                result = base.ConvertFrom(context, culture, value);
            } else {
                text = text.Trim();
                // Empty or whitespace-only text gives null rather than a TxtLabelKey, so the
                // caller receives no key at all.
                if (text.Length == 0) {
                    result = null;
                } else {
                    // Uses the same culture fallback as ConvertTo, so text written by ConvertTo
                    // parses back with the same separator.
                    if (culture == null) {
                        culture = Globalization.CultureInfo.CurrentCulture;
                    }
                    // Only the first character of the list separator splits the text, for example
                    // ',' under en-US.
                    char c = culture.TextInfo.ListSeparator[0];
                    // With ',' as the separator, "3, 12" splits into "3" and " 12", and the
                    // integer converter reads these as 3 and 12.
                    string[] parts = text.Split(new char[]{c});
                    int[] numbers = new int[parts.Length];
                    ComponentModel.TypeConverter converter = ComponentModel.TypeDescriptor.GetConverter(typeof(int));
                    for (int i = 0; i < numbers.Length; i++) {
                        // Each part must parse as an int; a non-numeric part throws from the
                        // integer converter before the count is checked.
                        numbers[i] = System.Convert.ToInt32(converter.ConvertFromString(context, culture, parts[i]));
                    }
                    // Exactly two numbers are required, so one number, or three such as "1, 2, 3",
                    // raises ArgumentException.
                    if (numbers.Length == 2) {
                        result = new TxtLabelKey(numbers[0], numbers[1]);
                    } else {
                        throw new ArgumentException(string.Format(" Text \"{0}\" cannot be parsed. The expected text format is \"{1}\".", text, "RecordNumber;Index"));
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// 指定した値オブジェクトを、指定した型に変換します。
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <param name="culture">変換を制御するカルチャを表す<see cref="Globalization.CultureInfo"/></param>
        /// <param name="value">変換する<see cref="Object"/></param>
        /// <param name="destinationType">変換先の型を表す<see cref="Type"/></param>
        /// <returns>value パラメーターを destinationType パラメーターが表す型に変換した結果の<see cref="Object"/></returns>
        public override object ConvertTo(ComponentModel.ITypeDescriptorContext context, Globalization.CultureInfo culture, object value, Type destinationType) {
            if (destinationType is null) {
                throw new ArgumentNullException(nameof(destinationType));
            }
            if (value is TxtLabelKey) {
                TxtLabelKey key = (TxtLabelKey)value;
                if (destinationType == typeof(string)) {
                    if (culture == null) {
                        culture = Globalization.CultureInfo.CurrentCulture;
                    }
                    // The joiner is the separator plus a space, so a key with RecordNumber 3 and
                    // Index 12 becomes "3, 12" under en-US, which ConvertFrom accepts.
                    string text = culture.TextInfo.ListSeparator + " ";
                    ComponentModel.TypeConverter converter = ComponentModel.TypeDescriptor.GetConverter(typeof(int));
                    string[] parts = new string[2];
                    parts[0] = converter.ConvertToString(context, culture, key.RecordNumber);
                    parts[1] = converter.ConvertToString(context, culture, key.Index);
                    return string.Join(text, parts);
                }
                if (destinationType == typeof(ComponentModel.Design.Serialization.InstanceDescriptor)) {
                    // The descriptor names the public (int, int) constructor with RecordNumber and
                    // Index as arguments. If no such constructor is found, control falls through
                    // to the base converter.
                    Reflection.ConstructorInfo constructor = typeof(TxtLabelKey).GetConstructor(new Type[]{typeof(int), typeof(int)});
                    if (constructor != null) {
                        return new ComponentModel.Design.Serialization.InstanceDescriptor(constructor, new object[]{key.RecordNumber, key.Index});
                    }
                }
            }
            // Non-key values and other destination types, and the case where no constructor is
            // found, all go to the base converter.
            return base.ConvertTo(context, culture, value, destinationType);
        }

        /// <summary>
        /// 指定したプロパティのコレクションを格納するためのオブジェクトを再作成します。
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <param name="propertyValues">プロパティ値の名前付きコレクションを格納する<see cref="Collections.IDictionary"/></param>
        /// <returns>格納されたプロパティ値に基づく新しい<see cref="Object"/></returns>
        public override object CreateInstance(ComponentModel.ITypeDescriptorContext context, Collections.IDictionary propertyValues) {
            if (propertyValues is null) {
                throw new ArgumentNullException(nameof(propertyValues));
            }
            // The dictionary keys must be exactly "RecordNumber" and "Index", the same names that
            // GetProperties exposes.
            object recordNumber = RuntimeHelpers.GetObjectValue(propertyValues["RecordNumber"]);
            object index = RuntimeHelpers.GetObjectValue(propertyValues["Index"]);
            // Both entries must be boxed ints; missing entries, or values of another type such as
            // long or string, raise ArgumentException.
            if (recordNumber is null || index is null || !(recordNumber is int) || !(index is int)) {
                throw new ArgumentException("IDictionary parameter contains at least one entry that is not valid. " +
                    "Ensure all values are consistent with the object's properties.");
            }
            return new TxtLabelKey(System.Convert.ToInt32(recordNumber), System.Convert.ToInt32(index));
        }

        /// <summary>
        /// CreateInstance を使って、現在の型の新しいオブジェクトが作成されるかどうかを判断します。
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <remarks>新しいオブジェクトが作成される場合は True を返します。</remarks>
        public override bool GetCreateInstanceSupported(ComponentModel.ITypeDescriptorContext context) {
            // Returning true makes the property grid call CreateInstance to build a new key after
            // a sub-property edit.
            return true;
        }

        /// <summary>
        /// このコンバーターがサポートしているプロパティのセットを取得します。 
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <param name="value">このコンバーターを使用する<see cref="Object"/></param>
        /// <param name="attributes">フィルターとして使用する属性の配列</param>
        /// <returns>このオブジェクトのプロパティ記述子のコレクションを含む<see cref="ComponentModel.PropertyDescriptorCollection"/></returns>
        public override ComponentModel.PropertyDescriptorCollection GetProperties(ComponentModel.ITypeDescriptorContext context, object value, Attribute[] attributes) {
            // The descriptors are sorted with RecordNumber first and Index second, matching the
            // order of the constructor arguments and of the text form.
            return ComponentModel.TypeDescriptor.GetProperties(typeof(TxtLabelKey), attributes).Sort(new string[]{"RecordNumber", "Index"});
        }

        /// <summary>
        /// GetProperties を使用して、このオブジェクトのプロパティを見つけることができるかどうかを示します。 
        /// </summary>
        /// <param name="context">型書式指定コンテキストを提供する<see cref="ComponentModel.ITypeDescriptorContext"/></param>
        /// <returns>true の場合、プロパティを見つけることができます。それ以外の場合は false。</returns>
        public override bool GetPropertiesSupported(ComponentModel.ITypeDescriptorContext context) {
            // Returning true lets the property grid expand a key into its RecordNumber and Index
            // sub-properties.
            return true;
        }
    }
}
