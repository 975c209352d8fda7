/*
 * Shapes JSON-RPC 2.0 messages: a request carrying id, method and params, a response carrying a
 * result or an error, and an exception type holding the error's code, message and data. Both
 * message types report the fixed version string "2.0" through a read-only property.
 */
using System;

namespace ASCOM.LORMELOR.APP.Classes {
    public class JsonRpcException : System.ApplicationException {

        public int code { get; set; }
        public string message { get; set; }
        public object data { get; set; }

        public JsonRpcException(int code, string message, object data) {

            this.code = code;
            this.message = message;
            this.data = data;
        }
        
    }

    public class JsonRpcRequest {

        public JsonRpcRequest() {
        }

        public string JsonRPC => "2.0";
        public int Id { get; set; }
        public string Method { get; set; }
        public object Params { get; set; }

        public override string ToString() {
            return null;
        }
    }

    public class JsonRpcResponse {

        public string JsonRpc => "2.0";
        public object Result { get; set; }
        public JsonRpcException Error { get; set; }
        public int Id { get; set; }
    }
}
