namespace IXVEVO.BasicDiags.Models
{
    /// <summary>
    /// The result of one basic diagnostic as the processing screen shows it: its type, the translation key of its
    /// text, and the defect code of a failure.
    /// </summary>
    public class BasicDiagsResultsData
    {
        public enum ResultType { PASS, FAIL, SUCCESS, FAILED, INCOMPLETE }

        public ResultType DiagResultType;
        public string DiagResultText1 = string.Empty;
        public string DefectCode = string.Empty;
    }
}
