/*
 * Wraps a response body stream, plus status code and headers for HTTP replies, so callers read
 * normal replies, failed HTTP replies and socket errors the same way through Stream.
 */
using System;
using System.Net;
using System.IO;
using System.Net.Sockets;
using System.Text;


namespace JALVANEX {
  class ResponseData {
    public readonly bool IsWebResponse;

    public readonly HttpStatusCode StatusCode;
    public readonly WebHeaderCollection Headers;

    public readonly Stream Stream;


    public ResponseData(HttpWebResponse hwr) {
      if (hwr == null) {
        throw new ArgumentNullException();
      }

      IsWebResponse = true;

      StatusCode = hwr.StatusCode;
      Headers = hwr.Headers;

      Stream = hwr.GetResponseStream();
    }

    public ResponseData(Stream s) {
      IsWebResponse = false;

      Stream = s;
    }

    public static ResponseData FromException(WebException ex) {
      if (ex.Response == null) {
        // Null when the WebException carries no response; callers must check before using the
        // result.
        return null;
      }
      return new ResponseData((HttpWebResponse)ex.Response);
    }

    public static ResponseData FromException(SocketException ex) {
      // The socket error message becomes a UTF-8 in-memory body; StatusCode and Headers keep
      // default values and IsWebResponse is false.
      return new ResponseData(new MemoryStream(Encoding.UTF8.GetBytes(ex.Message)));
    }
  }
}
