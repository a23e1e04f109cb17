#!/usr/bin/env python3
"""Stand-in for a Mantis server, with the pages PridaDex's HttpMantisSendReport uses.

login.php (redirects to "return", or to login_page.php?error=1); login_select_proj_page.php and
set_project.php (project_id); my_view_page.php; view_all_set.php keeps the search filter for
view_all_bug_page.php; bug_report_advanced_page.php and bug_report.php (multipart, with its token and
file); bug_update_page.php and bug_update.php (with its token; status included; adds a note);
view.php. Users, projects (with categories) and issues live in memory; /_state lists them as XML.

  python3 mantis.py --port 8084 --user dev:secret --project Demo:General,UI
"""
import common
from common import escape, hidden, select

BUGS = []
STATUS = [(10, 'new'), (20, 'feedback'), (50, 'assigned'), (80, 'resolved'), (90, 'closed')]
SEVERITY = [(10, 'feature'), (50, 'minor'), (60, 'major'), (70, 'crash')]
PRIORITY = [(20, 'low'), (30, 'normal'), (40, 'high')]
PAGES = ('login_page', 'login_select_proj_page', 'set_project', 'my_view_page', 'view_all_set', 'view_all_bug_page',
         'bug_report_advanced_page', 'bug_report', 'bug_update_page', 'bug_update', 'view')
LOGIN = ('<form method="post" action="login.php"><input type="text" name="username">'
         '<input type="password" name="password"></form>')


def error(text):
    return '<p>APPLICATION ERROR</p><p>%s</p>' % text


class Mantis(common.Handler):
    title = 'Mantis stand-in'

    def route(self, page):
        f, s = self.form, self.session
        if page == 'login.php':
            if f.get('username') in self.users and self.users[f['username']] == f.get('password'):
                s['user'] = f['username']
                return self.redirect(f.get('return') or 'my_view_page.php')
            return self.redirect('login_page.php?error=1')
        if page[:-4] not in PAGES or not page.endswith('.php'):
            return super().route(page)
        if page == 'login_page.php' or 'user' not in s:
            return self.html(('<p>Your account may be disabled or blocked or the username/password you entered is '
                              'incorrect.</p>' if f.get('error') else '') + LOGIN)
        if 'project' not in s and page not in ('login_select_proj_page.php', 'set_project.php'):
            return self.redirect('login_select_proj_page.php')
        getattr(self, page[:-4])()

    def projects_list(self):
        return [(i, p) for i, (p, _) in enumerate(self.projects, 1)]

    def bug(self, key):
        b = next((b for b in BUGS if str(b['id']) == self.form.get(key, '').lstrip('0')), None)
        if b is None:
            self.html(error('Issue %s not found.' % escape(self.form.get(key, ''))))
        return b

    def login_select_proj_page(self):
        self.html('<form method="post" action="set_project.php">%s</form>' % select('project_id', self.projects_list()))

    def set_project(self):
        pid = int(self.form.get('project_id') or 0)
        if pid not in dict(self.projects_list()):
            return self.redirect('login_select_proj_page.php')
        self.session['project'] = pid
        self.redirect('my_view_page.php')

    def my_view_page(self):
        self.html('<form method="post" action="set_project.php">Project: %s</form>\n<p>Logged in as %s</p>' % (
            select('project_id', self.projects_list(), self.session['project']), escape(self.session['user'])))

    def view_all_set(self):
        self.session['filter'] = self.form.get('search', '') if self.form.get('type') == '1' else ''
        self.redirect('view_all_bug_page.php')

    def view_all_bug_page(self):
        text = self.session.get('filter', '').strip().lower()
        found = [b for b in BUGS if b['project'] == self.session['project'] and text in
                 '\n'.join([b['summary'], b['description']] + b['notes']).lower()]
        self.html('<form method="post" action="view_all_set.php?f=3">%s<input type="text" name="search" value="%s">'
                  '<input type="submit" name="filter" value="Apply Filter"></form>\n<form method="post" action="view_all_set.php">'
                  '%s<input type="submit" name="reset_query_button" value="Reset"></form>\n<table>%s</table>' % (
                      hidden('type', 1), escape(text), hidden('type', 0), ''.join(
                          '<tr><td><a href="bug_update_page.php?bug_id=%07d">edit</a></td><td><a href="view.php?id=%d">%07d</a>'
                          '</td><td>%s</td><td>%s</td></tr>' % (b['id'], b['id'], b['id'], dict(STATUS)[b['status']],
                                                                 escape(b['summary'])) for b in found)))

    def fields(self, b):
        cats = dict(self.projects)[dict(self.projects_list())[b['project']]]
        return ('Category: %s\nSeverity: %s\nReproducibility: %s\nPriority: %s\nAssign to: %s\n' % (
            select('category', [(c, c) for c in cats], b['category']), select('severity', SEVERITY, b['severity']),
            select('reproducibility', [(10, 'always'), (70, 'have not tried')], b['reproducibility']),
            select('priority', PRIORITY, b['priority']),
            select('handler_id', [(0, '')] + list(enumerate(self.users, 1)), b['handler'])))

    def bug_report_advanced_page(self):
        new = dict(project=self.session['project'], category='', severity=50, reproducibility=70, priority=30, handler=0)
        self.html('<form method="post" enctype="multipart/form-data" action="bug_report.php">\n%s%s%s\n%s'
                  'Platform: <input type="text" name="platform" value="">\nSummary: <input type="text" name="summary" value="">\n'
                  '<textarea name="description"></textarea>\n<textarea name="steps_to_reproduce"></textarea>\n'
                  '<input name="file" type="file" />\n<input type="submit" value="Submit Report">\n</form>' % (
                      hidden('bug_report_token', self.session['token']), hidden('m_id', 0),
                      hidden('project_id', self.session['project']), self.fields(new)))

    def bug_report(self):
        f = self.form
        cats = dict(self.projects).get(dict(self.projects_list()).get(int(f.get('project_id') or 0)), ())
        if f.get('bug_report_token') != self.session['token'] or f.get('category') not in cats:
            return self.html(error('Invalid form security token or category.'))
        if not f.get('summary', '').strip() or not f.get('description', '').strip():
            return self.html(error('A necessary field "summary" or "description" was empty.'))
        b = dict(id=len(BUGS) + 1, project=int(f['project_id']), category=f['category'], status=10, summary=f['summary'],
                 description=f['description'], notes=[], attachments=[], build=f.get('build', ''),
                 severity=int(f.get('severity') or 50), reproducibility=int(f.get('reproducibility') or 70),
                 priority=int(f.get('priority') or 30), handler=int(f.get('handler_id') or 0))
        if self.files.get('file', ('',))[0]:
            b['attachments'].append(self.files['file'])
        BUGS.append(b)
        self.html('<p>Operation successful.</p><p><a href="view.php?id=%d">View Submitted Issue %d</a></p>' % (b['id'], b['id']))

    def bug_update_page(self):
        b = self.bug('bug_id')
        if b is None:
            return
        self.html('<form method="post" action="bug_update.php">\n%s%s%s\n%sStatus: %s\n'
                  'Summary: <input type="text" name="summary" value="%s">\nBuild: <input type="text" name="build" value="%s">\n'
                  '<textarea name="description">%s</textarea>\n<textarea name="additional_information"></textarea>\n'
                  '<textarea name="bugnote_text"></textarea>\n<input type="submit" value="Update Information">\n</form>' % (
                      hidden('bug_update_token', self.session['token']), hidden('bug_id', b['id']), hidden('update_mode', 1),
                      self.fields(b), select('status', STATUS, b['status']), escape(b['summary']), escape(b['build']),
                      escape(b['description'])))

    def bug_update(self):
        f = self.form
        if f.get('bug_update_token') != self.session['token']:
            return self.html(error('Invalid form security token.'))
        b = self.bug('bug_id')
        if b is None:
            return
        for key in ('summary', 'description', 'build', 'category'):
            b[key] = f.get(key, '').strip() and f[key] or b[key]
        for key, field in (('status',) * 2, ('severity',) * 2, ('priority',) * 2, ('handler', 'handler_id')):
            b[key] = int(f.get(field) or b[key])
        if f.get('bugnote_text', '').strip():
            b['notes'].append(f['bugnote_text'])
        self.redirect('view.php?id=%d' % b['id'])

    def view(self):
        b = self.bug('id')
        if b is None:
            return
        self.html('<h1><a href="view.php?id=%d">%07d</a>: %s</h1>\n<p>%s, %s</p>\n<pre>%s</pre>\n%s\n<ul>%s</ul>' % (
            b['id'], b['id'], escape(b['summary']), escape(b['category']), dict(STATUS)[b['status']], escape(b['description']),
            ''.join('<pre>%s</pre>' % escape(n) for n in b['notes']), ''.join('<li>%s</li>' % escape(n) for n, _ in b['attachments'])))

    def state(self, root):
        for b in BUGS:
            common.add_bug(root, dict(b, texts=[b['description']] + b['notes']),
                           ('id', 'project', 'category', 'status', 'summary', 'build', 'handler'), [('comment', 'texts')], 'attachments')


if __name__ == '__main__':
    common.run(Mantis, common.options(__doc__).parse_args())
