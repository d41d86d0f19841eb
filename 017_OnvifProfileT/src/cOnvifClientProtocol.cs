/*
 * Prepares each ONVIF SOAP HTTP request with no Expect: 100-continue, no keep-alive and a limit of
 * 1000 connections per endpoint, and bounds it to 60 seconds: a one-shot timer aborts the stored
 * request when it fires, and Dispose stops and frees the timer.
 */
using System;
using System.Net;
using System.Net.Security;
using Microsoft.Web.Services3;
using System.Threading;

public class cOnvifClientProtocol : WebServicesClientProtocol
{
    const int MAXDURATIONINTERVAL = 60000;

    HttpWebRequest corerequest;
    Timer completetimer;

    protected override WebRequest GetWebRequest(Uri uri)
    {
        HttpWebRequest request = (HttpWebRequest)base.GetWebRequest(uri);
        request.ServicePoint.Expect100Continue = false;
		request.KeepAlive = false;
		if (request.ServicePoint.ConnectionLimit != 1000)
		{
			request.ServicePoint.ConnectionLimit = 1000;
		}
        corerequest = request;

        // With a period of Infinite the callback runs once, 60000 ms after the request is made,
        // and it aborts whatever request corerequest holds at that moment, which is the latest one
        // made.
        completetimer = new Timer(new TimerCallback(completetimercallback), null, MAXDURATIONINTERVAL, System.Threading.Timeout.Infinite);

        return request;
    }

    protected override void Dispose(bool disposing)
    {
        if (completetimer != null)
        {
            try
            {
                completetimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
            }
            catch { }

            completetimer.Dispose();
        }
        base.Dispose(disposing);
    }

    private void completetimercallback(object state)
    {
        if (corerequest != null)
        {
            try
            {
                corerequest.Abort();
            }
            catch { }
        }
    }

}
