#!/usr/bin/env python3
"""Stand-in for the HTTP data center's sign-in service, for the tests and examples on this machine.

Usage: python3 stubs/datacenter.py PORT    (listens on 127.0.0.1 only)

Accounts are kept in memory. It answers, under any path prefix, the pages that GarnoDor's
CallaTraClient (.aspx) and MangoCommonRuntime's MangoDCS (.asp) call, reading username (the
clients' percent-encoded UTF-8 bytes), password and code from the query. Global_User_Index.asp is
the software registration check, a licence check: it always refuses and no key is ever made, so
the keyed .asp login and exit always fail. Any other path: 404.
"""
from urllib.parse import parse_qs, urlsplit

from loopback import Handler, serve

accounts = {}  # user name -> {"password", "id", "online"}


class DataCenter(Handler):
    def do_GET(self):
        url = urlsplit(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
        name, password = query.get("username", ""), query.get("password", "")
        account = accounts.get(name)
        signed = account is not None and account["password"] == password
        page = url.path.rsplit("/", 1)[-1]
        if page in ("Global_User_Register.aspx", "Global_User_Register.asp"):
            if account is None:
                accounts[name] = {"password": password, "id": str(len(accounts) + 1), "online": False}
            answers = ("ErrorCode555", "ErrorCode556") if page.endswith("x") else ("0", "1")
            body = answers[account is not None]
        elif page == "Global_User_Login.aspx":
            if not signed:
                body = "ErrorCode174"
            elif account["online"]:
                body = "ErrorCode691|The account is already logged in."
            else:
                account["online"] = True
                body = "ErrorCode011|" + account["id"]
        elif page == "Global_User_Exit.aspx":
            if signed:
                account["online"] = False
            body = "ErrorCode003" if signed else "ErrorCode174"
        elif page == "Global_User_Index.asp":
            # status,Message,TimeOut,Key,Language,RtnCode: not registered, no key.
            body = "1,This software is not registered.,0,,0,1"
        elif page in ("Global_User_Login.asp", "Global_User_Exit.asp"):
            body = "1"
        else:
            return self.reply(404, "Not Found: " + url.path)
        self.reply(200, body)


if __name__ == "__main__":
    serve(DataCenter)
