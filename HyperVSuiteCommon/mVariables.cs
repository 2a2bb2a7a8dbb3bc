/*
 * Process-wide fields that any part of the suite reads and writes; GStr_MsgCap copies
 * mGlob.DefaultCaption once, when the class is first used.
 */
namespace Hyper_V_Suite_Common
{
	// Global values shared by the suite's parts.
	public static class mVariables
	{
		public enum ConversionEnum
		{
			TOLowerCase,
			ToUpperCase,
			ToUnicode,
			FromUniCode
		}

		public static string GStr_MsgCap = mGlob.DefaultCaption;
		public static bool IS_STARTUP_SUCCEED;
		public static short giAppEvaluationDomainCount;
		public static object gvarAppEvaluationDomainList;
	}
}
