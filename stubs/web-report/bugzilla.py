#!/usr/bin/env python3
"""Stand-in for a Bugzilla server, with the pages PridaDex's HttpBugzillaSendReport uses.

enter_bug.cgi logs in (Bugzilla_login, Bugzilla_password) and, given a product, shows the new-bug
form; buglist.cgi searches a product's bugs for a text in summaries and comments (closed bugs only
with bug_status=__all__); post_bug.cgi files a bug; attachment.cgi adds a file to a bug;
show_bug.cgi shows a bug with its change form; process_bug.cgi changes summary, component, version,
assignee and status and adds a comment. Users, products (their categories are the components) and
bugs live in memory; /_state lists the bugs as XML.

  python3 bugzilla.py --port 8081 --user dev@example.test:secret --project Demo:General,UI
"""
import common
from common import escape, hidden, select

BUGS = []
OPEN = ('NEW', 'ASSIGNED', 'REOPENED')
STATUSES = OPEN + ('RESOLVED', 'VERIFIED', 'CLOSED')
LOGOUT = '<p><a href="relogin.cgi?logout=1">Log out</a></p>'


def error(text):
    return '<h1>Error</h1><p>%s</p>' % text


class Bugzilla(common.Handler):
    title = 'Bugzilla stand-in'

    def route(self, page):
        f = self.form
        if page == 'enter_bug.cgi' and 'Bugzilla_login' in f:
            if f['Bugzilla_login'] not in self.users or self.users[f['Bugzilla_login']] != f.get('Bugzilla_password'):
                return self.html('<h1>Invalid Username Or Password</h1>'
                                 '<p>The username or password you entered is not valid.</p>')
            self.session['user'] = f['Bugzilla_login']
        pages = {'enter_bug.cgi': self.enter_bug, 'post_bug.cgi': self.post_bug, 'attachment.cgi': self.attachment,
                 'process_bug.cgi': self.process_bug, 'buglist.cgi': self.buglist, 'show_bug.cgi': self.show_bug}
        if page not in pages:
            return super().route(page)
        if page not in ('buglist.cgi', 'show_bug.cgi') and 'user' not in self.session:
            return self.html('<h1>Log in</h1><form method="post" action="enter_bug.cgi">'
                             '<input type="text" name="Bugzilla_login"><input type="password" name="Bugzilla_password">'
                             '</form>')
        pages[page]()

    def components(self, product):
        return dict(self.projects).get(product)

    def bug(self, bid):
        return next((b for b in BUGS if str(b['id']) == str(bid).strip()), None)

    def enter_bug(self):
        product = self.form.get('product')
        comps = self.components(product)
        if comps is None:
            return self.html('<h1>Enter Bug: choose a product</h1><ul>%s</ul>%s' % (''.join(
                '<li><a href="enter_bug.cgi?product=%s">%s</a></li>' % (escape(n), escape(n)) for n, _ in self.projects),
                LOGOUT))
        self.html('<h1>Enter Bug: %s</h1>\n<form name="Create" method="post" action="post_bug.cgi">\n%s\n'
                  'Version: %s\nComponent: %s\nSeverity: %s\nPriority: %s\n'
                  'Assignee: <input type="text" name="assigned_to" value="">\n'
                  'Summary: <input type="text" name="short_desc" value="">\n<textarea name="comment"></textarea>\n'
                  '<input type="submit" value="Commit">\n</form>\n%s' % (
                      escape(product), hidden('product', product), select('version', [('unspecified',) * 2], 'unspecified'),
                      select('component', [(c, c) for c in comps], comps[0]),
                      select('bug_severity', [(s, s) for s in ('major', 'normal', 'minor')], 'normal'),
                      select('priority', [(s, s) for s in ('P1', 'P2', 'P3')], 'P3'), LOGOUT))

    def post_bug(self):
        f = self.form
        if f.get('component') not in (self.components(f.get('product')) or ()) or not f.get('short_desc', '').strip():
            return self.html(error('You must enter a product, a component and a summary.'))
        if f.get('assigned_to') not in self.users:
            return self.html(error('There is no user named \'%s\'.' % escape(f.get('assigned_to', ''))))
        bug = dict(id=len(BUGS) + 1, product=f['product'], component=f['component'], summary=f['short_desc'],
                   version=f.get('version', 'unspecified'), status='NEW', assigned_to=f['assigned_to'],
                   comments=[f.get('comment', '')], attachments=[])
        BUGS.append(bug)
        self.html('<h1>Bug %d Submitted</h1>\n<p><a href="show_bug.cgi?id=%d">Bug %d</a> has been added.</p>\n%s\n%s' % (
            bug['id'], bug['id'], bug['id'], hidden('id', bug['id']), LOGOUT))

    def attachment(self):
        bug = self.bug(self.form.get('bugid'))
        name, data = self.files.get('data', ('', b''))
        if bug is None or self.form.get('action') != 'insert' or not name:
            return self.html(error('You must choose a bug and a file.'))
        bug['attachments'].append((name, data))
        self.html('<h1>Attachment to bug %d created</h1>\n<p><a href="attachment.cgi?id=%d.%d">%s</a></p>' % (
            bug['id'], bug['id'], len(bug['attachments']), escape(name)))

    def buglist(self):
        f = self.form
        text = f.get('content', '').strip().lower()
        found = [b for b in BUGS if f.get('product') in (None, b['product'])
                 and (b['status'] in OPEN or f.get('bug_status') == '__all__')
                 and text in '\n'.join([b['summary']] + b['comments']).lower()]
        self.html('<h1>Bug List</h1>\n<table>%s</table>\n<p>%d bugs found.</p>\n'
                  '<p><a href="query.cgi?format=advanced">Edit Search</a></p>' % (''.join(
                      '<tr><td><a href="show_bug.cgi?id=%d">%d</a></td><td>%s</td><td>%s</td></tr>' % (
                          b['id'], b['id'], b['status'], escape(b['summary'])) for b in found), len(found)))

    def show_bug(self):
        bug = self.bug(self.form.get('id'))
        if bug is None:
            return self.html(error('Bug #%s does not exist.' % escape(self.form.get('id', ''))))
        statuses = [bug['status'], 'RESOLVED' if bug['status'] in OPEN else 'REOPENED']
        self.html('<h1>Bug %d</h1>\n<form name="changeform" method="post" action="process_bug.cgi">\n%s\n%s\n'
                  'Summary: <input type="text" name="short_desc" value="%s">\nProduct: %s\nComponent: %s\n'
                  'Version: %s\nStatus: %s\nAssignee: <input type="text" name="assigned_to" value="%s">\n'
                  '<textarea name="comment"></textarea>\n<input type="submit" value="Commit">\n</form>\n%s\n<ul>%s</ul>' % (
                      bug['id'], hidden('id', bug['id']), hidden('form_name', 'process_bug'), escape(bug['summary']),
                      select('product', [(bug['product'],) * 2], bug['product']),
                      select('component', [(c, c) for c in self.components(bug['product'])], bug['component']),
                      select('version', [(bug['version'],) * 2], bug['version']),
                      select('bug_status', [(s, s) for s in statuses], bug['status']), escape(bug['assigned_to']),
                      ''.join('<pre class="bz_comment">%s</pre>' % escape(c) for c in bug['comments']),
                      ''.join('<li>%s</li>' % escape(n) for n, _ in bug['attachments'])))

    def process_bug(self):
        f = self.form
        bug = self.bug(f.get('id'))
        if bug is None:
            return self.html(error('Bug #%s does not exist.' % escape(f.get('id', ''))))
        if f.get('short_desc', '').strip():
            bug['summary'] = f['short_desc']
        if f.get('component') in self.components(bug['product']):
            bug['component'] = f['component']
        if f.get('assigned_to') in self.users:
            bug['assigned_to'] = f['assigned_to']
        if f.get('bug_status') in STATUSES:
            bug['status'] = f['bug_status']
        bug['version'] = f.get('version') or bug['version']
        if f.get('comment', '').strip():
            bug['comments'].append(f['comment'])
        self.html('<h1>Changes submitted for <a href="show_bug.cgi?id=%d">bug %d</a></h1>' % (bug['id'], bug['id']))

    def state(self, root):
        for b in BUGS:
            common.add_bug(root, b, ('id', 'product', 'component', 'version', 'status', 'summary', 'assigned_to'),
                           [('comment', 'comments')], 'attachments')


if __name__ == '__main__':
    common.run(Bugzilla, common.options(__doc__).parse_args())
