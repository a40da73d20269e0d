/*
 * Forwards botflow text to a single CBotflowAPI instance created in the constructor. It exposes
 * that instance's input, output and combined variable lists and its metadata through the
 * IBotflowContentHelper interface.
 */
using NorroVex;

namespace FoxCentral.Web.Helpers
{
    public class BotflowContentHelper : IBotflowContentHelper
    {
        private readonly CBotflowAPI cBotflowAPI;

        public BotflowContentHelper()
        {
            // This one instance serves every call made through the helper.
            this.cBotflowAPI = new CBotflowAPI();
        }

        public List<CVar> GetInputVariableList(string botflow)
        {
            return this.cBotflowAPI.GetInputVariableList(botflow);
        }

        public List<CVar> GetOutputVariableList(string botflow)
        {
            return this.cBotflowAPI.GetOutputVariableList(botflow);
        }

        public List<CVar> GetInputAndOutputVariableList(string botflow)
        {
            return this.cBotflowAPI.GetInputAndOutputVariableList(botflow);
        }

        public CBotflowMetaData GetBotflowMetadata(string botflow)
        {
            return this.cBotflowAPI.GetBotflowMetaData(botflow);
        }
    }
}
