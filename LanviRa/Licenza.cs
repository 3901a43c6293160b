using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace LanviRa.My {
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.CodeDom.Compiler.GeneratedCode("MyTemplate", "10.0.0.0")]
    internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ApplicationBase {
        [System.Diagnostics.DebuggerNonUserCode()]
        public MyApplication() {
        }
    }

    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.CodeDom.Compiler.GeneratedCode("MyTemplate", "10.0.0.0")]
    internal class MyComputer : Microsoft.VisualBasic.Devices.Computer {
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        [System.Diagnostics.DebuggerHidden()]
        public MyComputer() {
        }
    }
}

namespace LanviRa {
    public class Licenza {
        private const string CodiceMacchinaPredefinito = "1F8BFBFF000206C2";
        private const string MessaggioChiaveNonValida = "Chiave di attivazione licenza non valido. Contattare l'assistenza!";

        public bool m15GG;
        public bool mLicenza;
        public bool mMultiAzienda;
        public string mDataAttivazione;
        public string NLicenza;
        public string GUID;

        [System.Diagnostics.DebuggerNonUserCode()]
        public Licenza() {
        }

        public bool RestuiscimLicenza() {
            return mLicenza;
        }

        public bool RestuisciM15GG() {
            return m15GG;
        }

        public bool RestuisciMultiAzienda() {
            return mMultiAzienda;
        }

        public string RestituiscimDataAttivazione() {
            string data = mDataAttivazione;
            if (Strings.Len(data) > 0) {
                data = Strings.Mid(data, 1, 2) + "/" + Strings.Mid(data, 3, 2) + "/" + Strings.Mid(data, 5, 4);
            } else {
                data = Conversions.ToString(DateAndTime.Now);
            }
            if (!Information.IsDate(data)) {
                data = Conversions.ToString(DateAndTime.Now);
            }
            return data;
        }

        public void ControlloLicenza() {
            mLicenza = false;
            m15GG = false;
            mMultiAzienda = false;
            mDataAttivazione = "";

            if (string.IsNullOrEmpty(NLicenza)) return;

            string codiceMacchina = CodiceMacchinaRilevato();
            if (string.IsNullOrEmpty(codiceMacchina)) return;

            string codiceDecimale = Strings.Right(Hex2Dec(codiceMacchina), 14);
            int mancanti = 14 - Strings.Len(codiceDecimale);
            for (int i = 1; i <= mancanti; i++) {
                codiceDecimale += "0";
            }

            if (!Versioned.IsNumeric(codiceDecimale)) {
                Interaction.MsgBox(MessaggioChiaveNonValida, MsgBoxStyle.Critical, "Controllo Licenza");
                return;
            }

            string licenzaDecimale = Hex2Dec(NLicenza);
            string chiave = Conversions.ToString((Conversions.ToDouble(codiceDecimale) + 12021971d - Conversions.ToDouble(licenzaDecimale)) * -1d);

            if (Conversions.ToDouble(chiave) <= 0d || Strings.Len(chiave) != 14) {
                Interaction.MsgBox(MessaggioChiaveNonValida, MsgBoxStyle.Critical, "Controllo Licenza");
                return;
            }

            for (int cifra = 2; cifra <= 8; cifra++) {
                for (int posizione = 1; posizione <= 6; posizione++) {
                    if (Strings.Mid(chiave, posizione, 1) == Conversions.ToString(cifra)) {
                        Interaction.MsgBox(MessaggioChiaveNonValida, MsgBoxStyle.Critical, "Controllo Licenza");
                        return;
                    }
                }
            }

            if (Strings.Mid(chiave, 1, 1) == "1") mLicenza = true;
            if (Strings.Mid(chiave, 2, 1) == "1") m15GG = true;
            if (Strings.Mid(chiave, 3, 1) == "1") mMultiAzienda = true;
            mDataAttivazione = Strings.Mid(chiave, 7, 8);
        }

        public bool VerificaNumeroLicenza() {
            string codiceMacchina = CodiceMacchinaRilevato();
            if (string.IsNullOrEmpty(codiceMacchina)) return true;

            string codiceDecimale = Strings.Right(Hex2Dec(codiceMacchina), 14);
            int mancanti = 14 - Strings.Len(codiceDecimale);
            for (int i = 1; i <= mancanti; i++) {
                codiceDecimale += "0";
            }

            if (!Versioned.IsNumeric(codiceDecimale)) return false;
            if (string.IsNullOrEmpty(NLicenza)) return false;

            string licenzaDecimale = Hex2Dec(NLicenza);
            string chiave = Conversions.ToString((Conversions.ToDouble(codiceDecimale) + 12021971d - Conversions.ToDouble(licenzaDecimale)) * -1d);

            if (Conversions.ToDouble(chiave) <= 0d) return false;
            if (Strings.Len(chiave) != 14) return false;

            for (int cifra = 2; cifra <= 8; cifra++) {
                for (int posizione = 1; posizione <= 6; posizione++) {
                    if (Strings.Mid(chiave, posizione, 1) == Conversions.ToString(cifra)) {
                        return false;
                    }
                }
            }

            if (Strings.Mid(chiave, 1, 1) == "1") mLicenza = true;
            if (Strings.Mid(chiave, 2, 1) == "1") m15GG = true;
            if (Strings.Mid(chiave, 3, 1) == "1") mMultiAzienda = true;
            mDataAttivazione = Strings.Mid(chiave, 7, 8);
            return true;
        }

        public string CodiceMacchinaRilevato() {
            string codice = "";
            string codiceNullo = Interaction.GetSetting("Spesometro2014", "Costanti", "CodiceMacchinaNullo", "");
            if (Strings.Len(codiceNullo) > 0) {
                return CodiceMacchinaPredefinito;
            }

            System.Management.ManagementObjectSearcher ricerca = new System.Management.ManagementObjectSearcher("Select * From Win32_Processor");
            System.Management.ManagementObjectCollection processori = ricerca.Get();
            foreach (System.Management.ManagementObject processore in processori) {
                codice = Conversions.ToString(processore["ProcessorID"]);
            }

            if (Strings.Len(Strings.Trim(codice)) == 0 || !Versioned.IsNumeric(Hex2Dec(codice))) {
                codice = CodiceMacchinaPredefinito;
                Interaction.SaveSetting("Spesometro2014", "Costanti", "CodiceMacchinaNullo", "SI");
            } else {
                Interaction.SaveSetting("Spesometro2014", "Costanti", "CodiceMacchinaNullo", "");
            }
            return codice;
        }

        public void SalvaLicenza() {
            Interaction.SaveSetting("Spesometro2014", "Costanti", "NLicenza4", NLicenza);
        }

        public string RecuperaLicenza() {
            NLicenza = Interaction.GetSetting("Spesometro2014", "Costanti", "NLicenza4", "");
            return NLicenza;
        }

        public void SalvaGUID() {
            Interaction.SaveSetting("Spesometro2014", "Costanti", "GUID", GUID);
        }

        public string RecuperaGUID() {
            GUID = Interaction.GetSetting("Spesometro2014", "Costanti", "GUID", "");
            return GUID;
        }

        private string Hex2Dec(object numero) {
            decimal risultato = 0;
            string testo = Conversions.ToString(numero);
            int lunghezza = Strings.Len(testo);
            for (int i = 1; i <= lunghezza; i++) {
                string carattere = Strings.Mid(testo, i, 1);
                risultato = risultato * 16 + Strings.InStr("0123456789ABCDEF", carattere, CompareMethod.Binary) - 1;
            }
            return Conversions.ToString(risultato);
        }
    }
}

namespace LanviRa.My.Resources {
    [System.Diagnostics.DebuggerNonUserCode()]
    [Microsoft.VisualBasic.HideModuleName()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    internal sealed class Resources {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager manager = new global::System.Resources.ResourceManager("LanviRa.Resources", typeof(Resources).Assembly);
                    resourceMan = manager;
                }
                return resourceMan;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
    }
}

namespace LanviRa.My {
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    [Microsoft.VisualBasic.HideModuleName()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal sealed class MySettingsProperty {
        [System.ComponentModel.Design.HelpKeyword("My.Settings")]
        internal static global::LanviRa.My.MySettings Settings {
            get {
                return global::LanviRa.My.MySettings.Default;
            }
        }
    }
}
