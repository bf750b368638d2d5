/*
 * Lists control panel categories as unsigned values, from Other at 0 to SecurityCenter at 10.
 */
using System;

namespace LogicNP.EZNamespaceExtensions
{
	public enum ControlPanelCategory : uint
	{
		/// <summary>
		/// None is UInt32.MaxValue, which the uint backing holds and which lies outside the 0 to 10
		/// range.
		/// </summary>
		None = UInt32.MaxValue, 
		Other = 0,
		AppearanceAndThemes = 1,
		PrintersAndOtherHardware = 2,
		NetworkAndInternetOptions = 3,
		SoundsSpeechAndAudioDevices = 4,
		PerformanceAndMaintenance = 5,
		DateTimeLanguageAndRegionalOptions = 6,
		AccessibilityOptions = 7,
		AddOrRemovePrograms = 8,
		UserAccounts = 9,
		SecurityCenter = 10,
	}
}
