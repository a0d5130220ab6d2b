/*
 * Models a gravity sewer pipe section. It derives a design maximum flow from the daily flow times
 * a peaking factor, and it derives the pipe's carrying capacity through a chain of computed
 * properties: inner diameter from the catalog wall thickness, filling angle, wetted area and
 * perimeter, hydraulic radius, Chezy coefficient, speed and flow. Nothing is cached, so every read
 * recomputes from Dnom, Skew, H_D, SDR and Material. CalcDiam moves Dnom up the catalog series
 * until capacity Q reaches Qmax_l_per_sec. CalkV raises Skew until V reaches a minimum speed set
 * by Dnom.
 */
using IS.Hydro.Common;
using psm_sch;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

namespace IS.Hydro.Sewerage
{
    public class SewerPipe
    {
        #region Поля
        /// <summary>
        /// Общий намерянный расход
        /// </summary>
        [DisplayName("Общий расход (м³/сут)")]
        [Description("Общий расход на участке в сутки, (м³/сут)")]
        public float Q_m3_per_day { get; private set; }
        /// <summary>
        /// Средний расход
        /// </summary>
        [DisplayName("Средний расход (л/сек)")]
        [Description("Средний расход на участке в секунду, (л/сек)")]
        public float Qsr_l_per_sec { get => Q_m3_per_day / 86.4f; }
        /// <summary>
        /// Коэфициент неравномерности
        /// </summary>
        [DisplayName("К-нт неравномерности")]
        [Description("Общий коэфициент неравномерности притока")]
        public float K_inflow
        {
            get
            {
                // Peaking factor as a piecewise linear function of Qsr in l/s. It is 6 below 0.5
                // l/s and 1.52 from 5000 l/s. Example: 100 m³/day gives Qsr ≈ 1.157 l/s, which
                // falls in the second band: 4.6 − (1.157 − 5)·0.22 ≈ 5.45.
                if (Qsr_l_per_sec < 0.5f) return 6;
                else if (Qsr_l_per_sec < 10f) return 4.6f - (Qsr_l_per_sec - 5f) * 0.22f;
                else if (Qsr_l_per_sec < 20f) return 3.5f - (Qsr_l_per_sec - 10f) * 0.06f;
                else if (Qsr_l_per_sec < 50f) return 2.9f - (Qsr_l_per_sec - 20f) * 0.02f;
                else if (Qsr_l_per_sec < 100f) return 2.3f - (Qsr_l_per_sec - 50f) * 0.006f;
                else if (Qsr_l_per_sec < 300f) return 2f - (Qsr_l_per_sec - 100f) * 0.00075f;
                else if (Qsr_l_per_sec < 500f) return 1.85f - (Qsr_l_per_sec - 300f) * 0.0002f;
                else if (Qsr_l_per_sec < 1000f) return 1.81f - (Qsr_l_per_sec - 500f) * 0.00012f;
                else if (Qsr_l_per_sec < 5000f) return 1.75f - (Qsr_l_per_sec - 1000f) * 0.0000575f;
                else return 1.52f;
            }
        }
        /// <summary>
        /// Максимальный расход
        /// </summary>
        [DisplayName("Максимальный расход")]
        [Description("Максимальный расход в секунду, (л/сек)")]
        public float Qmax_l_per_sec { get => Qsr_l_per_sec * K_inflow; }
        /// <summary>
        /// Условный Диаметр
        /// </summary>
        [DisplayName("Условный диаметр")]
        [Description("Условный диаметр трубы, (м)")]
        public Int16 Dnom { get; set; } = 0;
        /// <summary>
        /// Уклон
        /// </summary>
        [DisplayName("Уклон")]
        [Description("Уклон трубы")]
        public float Skew { get; set; } = 0;
        /// <summary>
        /// Коэфициент наполнения
        /// </summary>
        [DisplayName("К-нт наполнения")]
        [Description("Наполнение трубы, соотношение максимальной высоты уровня воды относительно лотка к диаметру трубы")]
        public float H_D { get; set; }
        /// <summary>
        /// Косинус угла наполнения
        /// </summary>
        [DisplayName("Косинус угла наполнения")]
        [Description("Косинус угла между горизонтельным диаметром и радиусом к точке граници наполнения")]
        public float Alfa_Cos { get => H_D > 0.5 ? H_D * 2 - 1 : H_D < 0.5 ? 1 - H_D * 2 : 0; }
        /// <summary>
        /// Угол наполнения
        /// </summary>
        [DisplayName("Угол наполнения, рад")]
        [Description("Угол между горизонтальным диаметром и радиусом к точке границы наполения, (радианы)")]
        public float Alpha_rad { get => (float)Math.Acos(Alfa_Cos); }
        /// <summary>
        /// Угол наполнения
        /// </summary>
        [DisplayName("Угол наполнения, град")]
        [Description("Угол между горизонтальным диаметром и радиусом к точке границы наполения, (°)")]
        public float Alpha_deg { get => Alpha_rad / (float)Math.PI * 180; }
        /// <summary>
        /// Синус угла наполнения
        /// </summary>
        [DisplayName("Синус угла наполнения")]
        [Description("Синус угла между горизонтельным диаметром и радиусом к точке граници наполнения")]
        public float Alpha_Sin { get => (float)Math.Sin(Alpha_rad); }
        /// <summary>
        /// Сортамент
        /// </summary>
        [DisplayName("Сортамент")]
        [Description("Таблица диаметров и толщин стенок труб, пока используем \"RDS11\" и \"RDS17\"")]
        public string SDR { get; set; }
        /// <summary>
        /// Внутренний диаметр трубы
        /// </summary>
        [DisplayName("Внутренний диаметр трубы")]
        [Description("Внутренний диаметр трубы (мм), расчитывается, как Dу - Толщина стенки * ")]
        public float Din
        {
            // Wall thickness is looked up by SDR series and then by Dnom, so both must be catalog
            // keys. The result is in mm, which is why the formulas below divide Din by 1000 to
            // work in metres.
            get => this.Dnom - PipesAssortment.Catalog[SDR][Dnom] * 2;
        }
        /// <summary>
        /// Расстояние от центра до стенки
        /// </summary>
        [DisplayName("Гор. расстояние от центра до стенки")]
        [Description("Горизонтальная проекция расстояия от оси, до точки максимального наполнения на стенке трубы, (м)")]
        public float A { get => Din / 2 / 1000 * Alpha_Sin; }
        /// <summary>
        /// Central angle of the segment cut off by the water line. Alfa_Cos is |2·H_D − 1|, the
        /// distance from the axis to the water line over the radius, so α is half this angle.
        /// Example: H_D 0.75 gives cos 0.5, α 60°, central angle 120°.
        /// </summary>
        public float Alpha2_deg { get => Alpha_deg * 2; }
        public float Alpha2_rad { get => Alpha2_deg * (float)Math.PI / 360; }
        /// <summary>
        /// Площадь Треугольника
        /// </summary>
        [DisplayName("Площадь треугольника")]
        [Description("Боже дай мне силы сформулировать, что это такое!!!")]
        public float TrgSquare { get => Din / 1000 * A * Alfa_Cos / 2; }
        /// <summary>
        /// Площадь Сектора
        /// </summary>
        [DisplayName("Площадь сектора")]
        [Description("Я не знаю что это")]
        public float SecSquare { get => (float)Math.Pow(Din / 1000, 2) / 4 * (float)Math.PI * Alpha2_deg / 360; }
        /// <summary>
        /// Wetted area in m². SecSquare − TrgSquare is the circular segment: the sector of angle 2α
        /// minus the triangle r²·sinα·cosα between its radii and the chord. Below half fill that
        /// segment is the water; above half fill it is the dry part, subtracted from the full
        /// circle. At exactly 0.5 the half circle is used.
        /// </summary>
        public float Omega { get => H_D > 0.5 ? (float)Math.Pow(Din / 1000, 2) / 4 * (float)Math.PI - (SecSquare - TrgSquare) : H_D < 0.5 ? SecSquare - TrgSquare : (float)Math.Pow(Din / 1000, 2) / 8 * (float)Math.PI; }
        /// <summary>
        /// Wetted perimeter in m, the arc under water. Below half fill it is the 2α arc; above half
        /// fill it is the circumference minus the dry arc; at 0.5 it is half the circumference.
        /// </summary>
        public float Hi { get => H_D > 0.5 ? Din / 1000 * (float)Math.PI * (1 - Alpha_deg / 180) : H_D < 0.5 ? Din / 1000 * (float)Math.PI * Alpha_deg / 180 : Din / 1000 * (float)Math.PI / 2; }
        /// <summary>
        /// Hydraulic radius in m. Example: Din 200 mm at H_D 0.5 gives Omega ≈ 0.0157 m² and Hi ≈
        /// 0.314 m, so R = 0.05 m. At H_D 0 both are 0, R is NaN, and that NaN carries into C, V
        /// and Q.
        /// </summary>
        public float R { get => Omega / Hi; }
        /// <summary>
        /// Материал трубы
        /// </summary>
        public string Material { get; private set; } = eMater.Чугун.ToString();
        /// <summary>
        /// Only the exact string "пп" selects the 0.01 roughness. Any other material, including an
        /// empty one, uses 0.014.
        /// </summary>
        public float K_tr { get => Material == "пп" ? 0.01f : 0.014f; }
        /// <summary>
        /// Chezy coefficient as (1/n)·R^y with n = K_tr, where the exponent y = 2.5√n − 0.13 −
        /// 0.75√R(√n − 0.1) itself depends on R.
        /// </summary>
        public float C { get => 1 / K_tr * (float)Math.Pow(R, 2.5 * Math.Sqrt(K_tr) - 0.13 - 0.75 * Math.Sqrt(R) * (Math.Sqrt(K_tr) - 0.1)); }
        /// <summary>
        /// Mean speed in m/s by V = C√(R·i), with Skew as the slope i, so V grows with √Skew.
        /// </summary>
        public float V { get => C * (float)Math.Sqrt(R * Skew); }
        /// <summary>
        /// Area in m² times speed in m/s gives m³/s; ×1000 turns it into l/s, comparable with
        /// Qmax_l_per_sec.
        /// </summary>
        public float Q { get => Omega * V * 1000; }
        public float Length { get; private set; } = 0;
        #endregion
        /// <summary>
        /// H_D is not set here and stays 0 until assigned through its property. Material is always
        /// replaced by the argument.
        /// </summary>
        public SewerPipe(float q_m3_per_day, Int16 dnom, float skew, string _SRD, float length, string material = "")
        {
            Q_m3_per_day = q_m3_per_day;
            Dnom = dnom;
            Skew = skew;
            SDR = _SRD;
            Length = length;
            Material = material;
        }
        /// <summary>
        /// Подбираем диаметр трубы
        /// </summary>
        public void CalcDiam()
        {
            // Each pass recomputes Q through the property chain with the new Dnom, while H_D and
            // Skew stay fixed. With H_D at 0, Q is NaN, the comparison is false, and Dnom is left
            // unchanged.
            while (Q<Qmax_l_per_sec)
            {
                // The largest size of the SDR series in the catalog is the last one tried. At that
                // size a message box is shown and Dnom stays there.
                if (Dnom >= PipesAssortment.Catalog[SDR].Keys.Max())
                {
                    MessageBox.Show("Не возможно подобрать трубу", "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                // The step goes to the next larger size of the SDR series in the catalog, e.g.
                // 160, 180, 200, 225 in SDR 17.
                Dnom = PipesAssortment.Catalog[SDR].Keys.Where(d => d > Dnom).Min();
            }
        }
        public void CalkV()
        {
            float a = 1.15f;
            // Minimum speed in m/s by size: up to 200 it is 0.7, up to 400 it is 0.8, up to 800 it
            // is 0.9, up to 1000 it is 1.0, and above that the initial 1.15 applies. Example: Dnom
            // 250 needs 0.8.
            if (Dnom <= 200) a = 0.7f;
            else if (Dnom <= 400) a = 0.8f;
            else if (Dnom <= 800) a = 0.9f;
            else if (Dnom <= 1000) a = 1.0f;
            while (V < a)
            {
                // V is recomputed at each check. Since it scales with √Skew, a V of 0.5 at slope
                // 0.01 becomes about 0.71 at 0.02. A NaN V never enters the loop.
                Skew += 0.01f;
            }
        }


    }
}
