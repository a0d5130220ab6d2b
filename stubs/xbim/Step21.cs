// Stand-in for the Xbim library (Xbim.Common.Step21: the ISO 10303-21 writer), written from the calls of the IFC exporter (008 psm_ifc); not the real library.
using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Xbim.Common.Metadata;
using Xbim.Ifc;

namespace Xbim.Common.Step21
{
    /// <summary>
    /// Only Ifc4 is defined here, while the real XbimSchemaVersion also names other schemas such as
    /// Ifc2X3.
    /// </summary>
    public enum XbimSchemaVersion { Ifc4 }

    /// <summary>Writes a model as an ISO 10303-21 (STEP physical file) exchange structure.</summary>
    internal static class Part21Writer
    {
        public static void Write(IfcStore model, string path)
        {
            var c = model.Credentials ?? new XbimEditorCredentials();
            var sb = new StringBuilder();
            sb.Append("ISO-10303-21;\n").Append("HEADER;\n");
            sb.Append("FILE_DESCRIPTION(('ViewDefinition [DesignTransferView]'),'2;1');\n");
            sb.Append("FILE_NAME(");
            Str(sb, Path.GetFileName(path)); sb.Append(',');
            Str(sb, DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)); sb.Append(",(");
            Str(sb, ((c.EditorsGivenName ?? "") + " " + (c.EditorsFamilyName ?? "")).Trim()); sb.Append("),(");
            Str(sb, c.EditorsOrganisationName ?? ""); sb.Append("),");
            Str(sb, "xbim_stub"); sb.Append(',');
            Str(sb, ((c.ApplicationFullName ?? "") + " " + (c.ApplicationVersion ?? "")).Trim()); sb.Append(",'');\n");
            sb.Append("FILE_SCHEMA(('IFC4'));\n").Append("ENDSEC;\n").Append("DATA;\n");
            foreach (var e in model.Instances.Items.OrderBy(x => x.EntityLabel))
            {
                var t = e.GetType();
                sb.Append('#').Append(e.EntityLabel).Append("=").Append(t.Name.ToUpperInvariant()).Append('(');
                var first = true;
                foreach (var a in ExpressMetaData.AttributesOf(t))
                {
                    if (!first) sb.Append(',');
                    first = false;
                    if (a.Derived) sb.Append('*');
                    else if (a.Property == null) sb.Append('$');
                    else Value(sb, a.Property.GetValue(e), a.Property.PropertyType);
                }
                sb.Append(");\n");
            }
            sb.Append("ENDSEC;\n").Append("END-ISO-10303-21;\n");
            File.WriteAllText(path, sb.ToString(), Encoding.ASCII);
        }

        /// <summary>
        /// One attribute value. A defined type standing where the schema has a select type is
        /// written typed, e.g. IFCLABEL('x'); where the attribute is of that type itself, bare.
        /// </summary>
        static void Value(StringBuilder sb, object v, Type declared)
        {
            switch (v)
            {
                case null: sb.Append('$'); break;
                case PersistEntity e: sb.Append('#').Append(e.EntityLabel); break;
                case IExpressValueType m:
                    var d = Nullable.GetUnderlyingType(declared) ?? declared;
                    if (m.Value == null) sb.Append('$');
                    else if (d.IsInterface || d == typeof(object))
                    {
                        sb.Append(v.GetType().Name.ToUpperInvariant()).Append('(');
                        Value(sb, m.Value, m.Value.GetType());
                        sb.Append(')');
                    }
                    else Value(sb, m.Value, m.Value.GetType());
                    break;
                case string s: Str(sb, s); break;
                case bool b: sb.Append(b ? ".T." : ".F."); break;
                case Enum en: sb.Append('.').Append(en.ToString()).Append('.'); break;
                case double r: Real(sb, r); break;
                case IList list:
                    var itemType = declared.IsGenericType ? declared.GetGenericArguments()[0] : typeof(object);
                    sb.Append('(');
                    for (int i = 0; i < list.Count; i++)
                    {
                        if (i > 0) sb.Append(',');
                        Value(sb, list[i], itemType);
                    }
                    sb.Append(')');
                    break;
                default: sb.Append(Convert.ToString(v, CultureInfo.InvariantCulture)); break;
            }
        }

        /// <summary>A REAL always has a decimal point: 3 → 3., 1E-05 → 1.E-05.</summary>
        static void Real(StringBuilder sb, double r)
        {
            var s = r.ToString("R", CultureInfo.InvariantCulture);
            var ePos = s.IndexOf('E');
            var mant = ePos < 0 ? s : s.Substring(0, ePos);
            if (mant.IndexOf('.') < 0 && !double.IsNaN(r) && !double.IsInfinity(r)) mant += ".";
            sb.Append(mant).Append(ePos < 0 ? "" : s.Substring(ePos));
        }

        /// <summary>
        /// A STRING: quote doubled, backslash doubled, printable ASCII as is, any other character
        /// in a \X2\...\X0\ run of four hex digits each (\X4\ with eight for characters past the BMP).
        /// </summary>
        static void Str(StringBuilder sb, string s)
        {
            sb.Append('\'');
            for (int i = 0; i < s.Length; i++)
            {
                char ch = s[i];
                if (ch == '\'') sb.Append("''");
                else if (ch == '\\') sb.Append("\\\\");
                else if (ch >= 0x20 && ch <= 0x7E) sb.Append(ch);
                else
                {
                    bool wide = char.IsSurrogatePair(s, i);
                    sb.Append(wide ? "\\X4\\" : "\\X2\\");
                    while (i < s.Length && (s[i] < 0x20 || s[i] > 0x7E) && char.IsSurrogatePair(s, i) == wide)
                    {
                        if (wide) { sb.Append(char.ConvertToUtf32(s, i).ToString("X8")); i += 2; }
                        else sb.Append(((int)s[i++]).ToString("X4"));
                    }
                    sb.Append("\\X0\\");
                    i--;
                }
            }
            sb.Append('\'');
        }
    }
}
