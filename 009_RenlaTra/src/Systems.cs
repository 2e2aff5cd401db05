using System.Collections.Generic;

namespace RenlaTra
{
    /// <summary>
    /// This class is used to determine if a product is using the default redirect
    /// </summary>
    class Systems
    {
        /// <summary>
        /// Lower-case tokens with no spaces, compared by substring against the normalised product
        /// name. The first token found wins, so a token that contains a shorter token must be
        /// listed before it.
        /// </summary>
        public List<string> Platforms = new List<string>();
        public List<string> SystemIDs = new List<string>(); 

        /// <summary>
        /// Each instance builds its own lists, so changes made to one instance do not affect any
        /// other.
        /// </summary>
        public Systems()
        {
            Platforms.Add("elitebook8440p"); // HP EliteBook 8440p Notebook PC
            Platforms.Add("compaq620"); // Compaq Presario CQ62 Notebook PC
            Platforms.Add("hp620"); // HP 620 Notebook PC
            Platforms.Add("probook4520s"); // HP ProBook 4520s Notebook PC
            Platforms.Add("probook4521s"); // HP ProBook SKIN 4521s Notebook PC
            Platforms.Add("elitebook6930p"); // HP EliteBook SKIN 6930p Notebook PC
            Platforms.Add("probook4320s"); // HP ProBook 4320s Notebook PC
            Platforms.Add("probook4321s"); // HP ProBook 4321s Notebook PC+B24:B
            Platforms.Add("compaq6730b"); // HP Compaq SKIN 6730b Notebook PC
            Platforms.Add("probook4420s"); // HP ProBook 4420s Notebook PC
            Platforms.Add("probook4421s"); // HP ProBook 4421s Notebook PC
            Platforms.Add("elitebook8540p"); // HP EliteBook 8540p Notebook PC
            Platforms.Add("elitebook2530p"); // HP EliteBook 2530p Notebook PC
            Platforms.Add("compaq515"); // HP 525 Notebook PC
            Platforms.Add("elitebook2540p"); // HP EliteBook 2540p Notebook PC
            Platforms.Add("probook6550b"); // HP ProBook SKIN 6550b Notebook PC
            Platforms.Add("probook4720s"); // HP ProBook 4720s Notebook PC
            Platforms.Add("probook4415s"); // HP ProBook 4415s Notebook PC
            Platforms.Add("compaq6530b"); // HP Compaq 6530b Notebook PC
            Platforms.Add("probook6440b"); // HP ProBook 6440b Notebook PC
            Platforms.Add("probook4510s"); // HP ProBook 4510s Notebook PC
            Platforms.Add("probook6545b"); // HP ProBook SKIN 6545b Notebook PC
            Platforms.Add("compaq610"); // Compaq Presario CQ61 Notebook PC
            Platforms.Add("probook6450b"); // HP ProBook 6450b Notebook PC
            Platforms.Add("probook6555b"); // HP ProBook 6555b Notebook PC
            Platforms.Add("mini2102"); // Mini 2102 Notebook PC
            Platforms.Add("probook4710s"); // HP ProBook 4710s Notebook PC
            Platforms.Add("elitebook2740p"); // HP EliteBook 2740p Notebook PC
            Platforms.Add("elitebook8530p"); // HP EliteBook 8530p Notebook PC
            Platforms.Add("elitebook2730p"); // HP EliteBook 2730p Notebook PC
            Platforms.Add("probook5310m"); // Mini 5310m Notebook PC
            Platforms.Add("elitebook8740w"); // HP EliteBook 8740w Mobile Workstation
            Platforms.Add("mini102"); // Mini 102 Notebook PC
            Platforms.Add("elitebook8730w"); // HP EliteBook 8730w Mobile Workstation
            Platforms.Add("probook6445b"); // HP ProBook 6445b Notebook PC
            Platforms.Add("probook4310s"); // HP ProBook 4310s Notebook PC
            Platforms.Add("probook6455b"); // HP ProBook 6455b Notebook PC
            Platforms.Add("hp4410t"); // HP 4410t Mobile Thin Client
            Platforms.Add("elitebook8530w"); // HP EliteBook 8530w Mobile Workstation
            Platforms.Add("probook4425s"); // HP ProBook 4425s Notebook PC
            Platforms.Add("hp4320t"); // HP 4320t Mobile Thin Client
            Platforms.Add("mini1101"); // Mini 1101 Netbook PC
            Platforms.Add("hp2533t"); // HP 2533t Mobile Thin Client
            Platforms.Add("mini5101"); // Mini 5101 Notebook PC
            Platforms.Add("compaq6735b"); // HP Compaq SKIN 6735b Notebook PC
            Platforms.Add("compaq6535b"); // HP Compaq SKIN 6535b Notebook PC
            
            // Kept in a separate list from Platforms. The two lists are not index-aligned and
            // their lengths differ.
            SystemIDs.Add("1411"); // HP EliteBook 8440p Notebook PC
            SystemIDs.Add("1413"); // HP Compaq Presario CQ62 Notebook PC
            SystemIDs.Add("1420"); // HP 620 Notebook PC
            SystemIDs.Add("1421"); // HP ProBook 4520s Notebook PC
            SystemIDs.Add("1423"); // HP ProBook 4521s Notebook PC
            SystemIDs.Add("142B"); // HP EliteBook 6930p Notebook PC
            SystemIDs.Add("1455"); // HP ProBook 4320s Notebook PC
            SystemIDs.Add("1456"); // HP ProBook 4321s Notebook PC
            SystemIDs.Add("1457"); // HP Compaq 6730b Notebook PC
            SystemIDs.Add("1458"); // HP ProBook 4420s Notebook PC
            SystemIDs.Add("1468"); // HP EliteBook 8540p Notebook PC
            SystemIDs.Add("146D"); // HP EliteBook 2530p Notebook PC
            SystemIDs.Add("146E"); // HP ProBook 4421s Notebook PC
            SystemIDs.Add("1471"); // HP 525 Notebook PC
            SystemIDs.Add("1472"); // HP EliteBook 2540p Notebook PC
            SystemIDs.Add("1476"); // HP ProBook 4421s Notebook PC
            SystemIDs.Add("1520"); // HP EliteBook 2530p Notebook PC
            SystemIDs.Add("1521"); // HP ProBook 4520s Notebook PC
            SystemIDs.Add("1526"); // HP EliteBook 2540p Notebook PC
            SystemIDs.Add("1583"); // HP 625 Notebook PC
            SystemIDs.Add("1608"); // HP ProBook 4720s Notebook PC
            SystemIDs.Add("1722"); // HP EliteBook 2740p Notebook PC
            SystemIDs.Add("1726"); // HP ProBook 4430s Notebook PC
            SystemIDs.Add("172A"); // HP EliteBook 8530p Notebook PC
            SystemIDs.Add("172B"); // HP EliteBook 6930p Notebook PC
            SystemIDs.Add("3072"); // HP ProBook 6440b Notebook PC
            SystemIDs.Add("3074"); // HP ProBook 6540b Notebook PC
            SystemIDs.Add("3077"); // HP ProBook 4510s Notebook PC
            SystemIDs.Add("3079"); // HP ProBook 650 Notebook PC
            SystemIDs.Add("307E"); // HP ProBook 6555b Notebook PC
            SystemIDs.Add("308A"); // HP EliteBook 2730p Notebook PC
            SystemIDs.Add("308B"); // HP ProBook 6440b Notebook PC
            SystemIDs.Add("308C"); // HP ProBook 6540b Notebook PC
            SystemIDs.Add("308D"); // HP ProBook 6460b Notebook PC
            SystemIDs.Add("308F"); // HP EliteBook 8740w Mobile Workstation
            SystemIDs.Add("30DB"); // HP ProBook 6550b Notebook PC
            SystemIDs.Add("30DC"); // HP ProBook 6560b Notebook PC
            SystemIDs.Add("30DD"); // HP ProBook 4510s Notebook PC
            SystemIDs.Add("30E0"); // HP ProBook 6465b Notebook PC
            SystemIDs.Add("30E1"); // HP ProBook 6555b Notebook PC
            SystemIDs.Add("30E3"); // HP ProBook 6545b Notebook PC
            SystemIDs.Add("30E7"); // HP ProBook 4315s Notebook PC
            SystemIDs.Add("30EB"); // HP ProBook 6455b Notebook PC
            SystemIDs.Add("30EC"); // HP ProBook 6555b Notebook PC
            SystemIDs.Add("30EE"); // HP ProBook 6545b Notebook PC
            SystemIDs.Add("3608"); // HP ProBook 4510s Notebook PC
            SystemIDs.Add("3609"); // HP EliteBook 8770w Mobile Workstation
            SystemIDs.Add("3634"); // HP ProBook 6360b Notebook PC
            SystemIDs.Add("3655"); // HP Compaq 6735b Notebook PC
            SystemIDs.Add("3660"); // HP Compaq Presario CQ61 Notebook PC
            SystemIDs.Add("7007"); // Mini 1101 Notebook PC
            SystemIDs.Add("7008"); // Mini 110-1100 Notebook Family
            SystemIDs.Add("7015");
            SystemIDs.Add("7016");
        }
    }
}
