  /*
   * Holds one alert's settings as plain settable properties: where it points (list Guid, item
   * number, view and its query), what kind of item it watches, how often and on which trigger it
   * fires. No value is checked.
   */
  using System;

  namespace RallaVik.DMF.ServiceTypes
  {
      public class AlertData
      {
          public string Title { get; set; }
          public string FullItemPath { get; set; }
          public string RootServerUrl { get; set; }
          public Guid ListId { get; set; }
          public Int32 ItemId { get; set; }
          public string ViewId { get; set; }
          public string ViewQuery { get; set; }
          public AlertItem ItemType { get; set; }
          public AlertFrequency Frequency { get; set; }
          public AlertFilter FilterIndex { get; set; }
          public AlertTrigger TriggerType { get; set; }
          public DateTime Time { get; set; }
      }
  }
