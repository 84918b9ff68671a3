using System;
using System.IO;

namespace Zalsaria.Upload
{
    /// <summary>
    /// Třída reprezentující jeden probíhající upload.
    /// </summary>
    public class UploadedFile
    {

        /// <summary>
        /// Čas, kdy začalo stahování
        /// </summary>
        private DateTime zacatek_stahovani;

        /// <summary>
        /// Čas posledního zjištění kolik se toho stáhlo
        /// </summary>
        private DateTime posledni_aktualizace;

        /// <summary>
        /// Kolik bytu bylo zatím staženo.
        /// </summary>
        private int stazeno_bytu;

        /// <summary>
        /// Celkem bylo přijato tolik bytů.
        /// </summary>
        private int celkem_bytu;

        /// <summary>
        /// Kolik bytů bylo staženo od posledního měření
        /// </summary>
        private int stazeno_od_posledni_aktualizace;

        /// <summary>
        /// Jaká byla rychlost stahování
        /// </summary>
        private double rychlost;

        /// <summary>
        /// Vážená rychlost stahování - jaký byl nedávný trend? (Pro odhad zbývajícího času)
        /// </summary>
        private double vazena_rychlost;

        /// <summary>
        /// Rychlost stahování již musí být vypočtena alespoň jednou
        /// </summary>
        private bool rychlost_merena = false;

        /// <summary>
        /// Jestli stahování již skončilo
        /// </summary>
        private bool hotovo;

        /// <summary>
        /// Jméno souboru, který se právě stahuje. Toto není absolutní název, nýbrž jen název.
        /// </summary>
        private string jmeno_souboru = string.Empty;

        /// <summary>
        /// Vytvoří nový popis staženého souboru
        /// </summary>
        /// <param name="celkem_bytu">Kolik je toho celkem staženo v multipart/form-data requestu</param>
        public UploadedFile (int celkem_bytu)
        {
            zacatek_stahovani = DateTime.Now;
            posledni_aktualizace = zacatek_stahovani;
            stazeno_bytu = 0;
            stazeno_od_posledni_aktualizace = 0;
            this.celkem_bytu = celkem_bytu;
            hotovo = false;
        }

        /// <summary>
        /// Updatuje progress. Toto metoda je vhodná pro přičtení bytů, které se netýkají souborů.
        /// </summary>
        /// <param name="pocet_bytu">Kolik je tu bytů přijato</param>
        public void UpdateProgress (int pocet_bytu)
        {
            UpdateProgress(pocet_bytu, null);
        }

        /// <summary>
        /// Updatuje progress.
        /// </summary>
        /// <param name="pocet_bytu">Kolik je tu bytů přijato</param>
        /// <param name="soubor">Jméno souboru, který se právě stahuje</param>
        public void UpdateProgress (int pocet_bytu, string soubor)
        {
            stazeno_bytu += pocet_bytu;
            stazeno_od_posledni_aktualizace += pocet_bytu;
            if (soubor != null) jmeno_souboru = Path.GetFileName(soubor);
        }

        /// <summary>
        /// Označí progress jako zakončený.
        /// </summary>
        public void UploadDone ()
        {
            hotovo = true;
        }

        /// <summary>
        /// Vrací true, pokud je stahování již u konce. Poté už nemá smysl tento request
        /// progressit, spíše je potřeba zavřít progress okno.
        /// </summary>
        public bool Done
        {
            get { return hotovo; }
        }

        /// <summary>
        /// Vrací procenta přijetí.
        /// </summary>
        public double DonePercents
        {
            get {
                return (double) stazeno_bytu / celkem_bytu;
            }
        }

        /// <summary>
        /// Pomocná metoda používaná pro zformátování byte na korektní zažitý jazyk
        /// </summary>
        /// <param name="b">Přenesené byty</param>
        private string FormatBytes(double b)
        {
            string form = "{0:0.##}&nbsp;{1}";
            if (b > 1073741824) return string.Format(form, b / 1073741824, "GB");
            if (b > 1048576) return string.Format(form, b / 1048576, "MB");
            if (b > 1024) return string.Format(form, b / 1024, "KB");
            return string.Format(form, b, "B");
        }

        /// <summary>
        /// Kolik bytů je staženo
        /// </summary>
        public int BytesDone
        {
            get {
                return stazeno_bytu;
            }
        }

        /// <summary>
        /// Relevantní string pro kolik bytů je staženo.
        /// </summary>
        public string BytesDoneString
        {
            get {
                return FormatBytes(stazeno_bytu);
            }
        }

        /// <summary>
        /// Kolik bytů je přijato celkem. Tato hodnota se z násobků nemění.
        /// </summary>
        public int TotalBytes
        {
            get { return celkem_bytu; }
        }

        /// <summary>
        /// String určený pro zobrazení TotalBytes
        /// </summary>
        public string TotalBytesString
        {
            get { return FormatBytes(celkem_bytu); }
        }

        /// <summary>
        /// Upraví rychlost stahovaní na základě aktuálních staženách dat a času posledního updatu.
        /// </summary>
        public void ComputeSpeed()
        {
            DateTime cur = DateTime.Now;
            double casDelta = (cur-posledni_aktualizace).TotalSeconds;
            rychlost = stazeno_od_posledni_aktualizace / casDelta;
            vazena_rychlost = rychlost_merena ? 0.5*vazena_rychlost+0.5*rychlost : rychlost;
            rychlost_merena = true;
            posledni_aktualizace = cur;
            stazeno_od_posledni_aktualizace = 0;
        }

        /// <summary>
        /// Rychlost stahování v byte.sek
        /// </summary>
        public double Speed
        {
            get { return rychlost; }
        }

        /// <summary>
        /// Rychlost stahování formátem V KB/MB/GB s jednotkou /s
        /// </summary>
        public string SpeedString
        {
            get { return FormatBytes(Speed) + "/s"; }
        }

        /// <summary>
        /// Průměrná rychlost stahování (bez ohledu na to, že zrovna třeba odesílám aktuálně)
        /// </summary>
        public double AvgSpeed
        {
            get { return stazeno_bytu / (DateTime.Now - zacatek_stahovani).TotalSeconds; }
        }

        /// <summary>
        /// Průměrná rychlost přenosu v relevantním formátu
        /// </summary>
        public string AvgSpeedString
        {
            get { return FormatBytes(AvgSpeed) + "/s"; }
        }

        /// <summary>
        /// Celková doba, kterou zatím trval upload
        /// </summary>
        public TimeSpan TotalTime
        {
            get { return DateTime.Now - zacatek_stahovani; }
        }

        /// <summary>
        /// Celková doba, kterou již trval upload - v relevantním formátu
        /// </summary>
        public string TotalTimeString
        {
            get {
                TimeSpan ts = TotalTime;
                return string.Format("{0:0}:{1:00}", (int) ts.TotalMinutes, ts.Seconds);
            }
        }

        /// <summary>
        /// Jak dlouho bude trvat do konce uploadu
        /// </summary>
        public TimeSpan TimeLeft
        {
            get {
                if (vazena_rychlost <= 0) return TimeSpan.Zero;
                return new TimeSpan(
                    (long)((celkem_bytu - stazeno_bytu) / vazena_rychlost * TimeSpan.TicksPerSecond));
            }
        }

        /// <summary>
        /// Konečný čas jako string relevantního formátu.
        /// </summary>
        public string TimeLeftString
        {
            get {
                TimeSpan ts = TimeLeft;
                return string.Format("{0:0}:{1:00}", (int) ts.TotalMinutes, ts.Seconds);
            }
        }

        /// <summary>
        /// Jaký soubor se právě stahuje
        /// </summary>
        public string CurrentFile
        {
            get { return jmeno_souboru; }
        }
    }
}
