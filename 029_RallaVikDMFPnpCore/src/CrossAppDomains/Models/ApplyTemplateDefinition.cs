/*
 * Data holders that pair a web URL with an ordered list of template definitions. Each definition
 * names a template file path and a list of integer handler values. Both constructors only copy
 * their arguments into settable properties, so nothing here checks for null or empty lists.
 */
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Models
{
   public class ApplyTemplateDefinition
    {
        public string FullWebUrl { get; set; }
        public List<TemplateDefinition> TemplateDefinitions { get; set; }

        public ApplyTemplateDefinition(string fullWebUrl, List<TemplateDefinition> templateDefinitions)
        {
            FullWebUrl = fullWebUrl;
            TemplateDefinitions = templateDefinitions;
        }
    }

    public class TemplateDefinition
    {
        public string TemplateFilePath { get; set; }
        public List<Int32> SequenceOfHandlersToProcess { get; set; }

        public TemplateDefinition(string templateFilePath, List<Int32> sequenceOfHandlersToProcess)
        {
            TemplateFilePath = templateFilePath;
            SequenceOfHandlersToProcess = sequenceOfHandlersToProcess;
        }
    }
}
