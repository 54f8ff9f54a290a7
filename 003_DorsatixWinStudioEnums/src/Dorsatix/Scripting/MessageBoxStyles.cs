/*
 * Numbers message box styles and answers: the button set, icon and default button each use their
 * own bit range, so one value of each can be OR-ed into a single style.
 */
namespace Dorsatix.Scripting
{
	public enum wsMessageStyle
	{
		// buttons flags		
		wsOKOnly						=	0x00000000,
		wsOKCancel						=	0x00000001,
		wsAbortRetryIgnore				=	0x00000002,
		wsYesNoCancel					=	0x00000003,
		wsYesNo							=	0x00000004,
		wsRetryCancel					=	0x00000005,
		//
		// icons
		//
		wsCritical						=	0x00000010,
		wsQuestion						=	0x00000020,
		wsExclamation					=	0x00000030,
		wsInformation					=	0x00000040,
		//
		// defualt buttons
		//
		wsDefaultButton1				=	0x00000000,
		wsDefaultButton2				=	0x00000100,
		wsDefaultButton3				=	0x00000200,
		wsDefaultButton4				=	0x00000300,
	}

	public enum wsMsgBoxResult
	{
		wsNone					= 0,
		wsOK					= 1,
		wsCancel				= 2,
		wsAbort					= 3,
		wsRetry					= 4,
		wsIgnore				= 5,
		wsYes					= 6,
		wsNo					= 7,

	};
}
