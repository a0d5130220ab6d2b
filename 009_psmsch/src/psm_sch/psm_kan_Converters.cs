/*
 * PropertyGrid converters. EnumTypeConverter reports its standard values as supported and
 * exclusive, so the grid offers a drop-down and accepts only listed values. VisualTypeConverter
 * lists four eMater materials and turns typed text into an eMater.
 */
using System;
using System.ComponentModel;
using System.Globalization;
namespace psm_sch
{
    public class EnumTypeConverter : TypeConverter
    {
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return true;
        }
    }
    /// <summary>
    /// Выбор материала трубопровода из списка
    /// </summary>
    public class VisualTypeConverter : EnumTypeConverter
    {
        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(new eMater[] { eMater.ПЭ, eMater.Стеклопластик, eMater.Сталь, eMater.Чугун });
        }
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is string)
                return (eMater)Enum.Parse(typeof(eMater), value.ToString(), true);
            else
                return base.ConvertFrom(context, culture, value);
        }
    }
}
