/*
 * Plain data holder for one translated text: a language key, a text key and its value, plus a tid
 * that the three-value constructor leaves at 0.
 */
using System;
using Microsoft.AspNetCore.Http;

namespace Communicator.Models
{
    public class LanguageModel
    {
        public int tid = 0;
        public string languageKey = String.Empty;
        public string textKey = String.Empty;
        public string value = String.Empty;

        public LanguageModel(){}
        public LanguageModel(string languageKey, string textKey, string value)
        {
            this.languageKey = languageKey;
            this.textKey = textKey;
            this.value = value;
        }
    }

   
}
