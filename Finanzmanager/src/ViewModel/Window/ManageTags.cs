/*
 * View model for a grid of tags that writes edits straight to storage through a Main instance
 * resolved from the Unity container. On construction it registers a delete command and an
 * AddingNewRow attached command, then fills Tags sorted by lowercase name. Existing tags are saved
 * on every property change through UpdateTag, while rows added in the grid are inserted when a
 * property changes and their ID is still 0. After each insert, update or delete,
 * ContentReader.ReadAll runs on a background task, and the grid is reloaded on the UI thread after
 * inserts and deletes.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Finanzmanager.Controller;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class ManageTags : ViewModelBase
    {
        public ManageTags(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            this.CreateCommands();
            this.UpdateGridViewData();
        }

        public ObservableCollection<Tag> Tags { get; set; } = new ObservableCollection<Tag>();

        public Tag SelectedTag { get; set; }

        private void CreateCommands()
        {
            this.Commands.Clear();
            // Delete is enabled only while a tag is selected, but DeleteTag acts on the command
            // parameter, not on SelectedTag.
            this.Commands.Add("BtnDelete", new Command("BtnDelete", "BtnDelete", new RelayCommand(this.DeleteTag, (object o) => this.SelectedTag != null, false)));
            this.AttachedCommands.Add("AddingNewRow", new AttachedCommandBehavior.SimpleCommand()
            {
                ExecuteDelegate = delegate (object o)
                {
                    // The grid passes the newly created row object, and AddingNewTag ignores
                    // anything that is not exactly a Tag.
                    this.AddingNewTag(o);
                }
            });
        }

        private void DeleteTag(object o)
        {
            if (o == null)
            {
                return;
            }
            // The confirmation text comes from lng with #Placeholder# replaced by the tag name;
            // any answer but Yes leaves the tag untouched.
            if (App.ShowMsgBox(lng.GetValue("ManageTags", "DeleteTagQuestion", "").Replace("#Placeholder#", ((Tag)o).Name), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                using (Main main = base.IUContainer.Resolve<Main>(new ResolverOverride[0]))
                {
                    try
                    {
                        main.Tags.Delete((Tag)o);
                        return;
                    }
                    catch (Exception ex)
                    {
                        App.GlobalExceptionHandler(ex, true);
                        return;
                    }
                    finally
                    {
                        // The finally block runs after both the return in try and the one in
                        // catch, so the content reload and grid refresh happen even when the
                        // delete fails.
                        Task.Factory.StartNew(delegate ()
                        {
                            this.IUContainer.Resolve<ContentReader>(new ResolverOverride[0]).ReadAll();
                        }).ContinueWith(delegate (Task t)
                        {
                            // The continuation runs off the UI thread, so the ObservableCollection
                            // is rebuilt through the dispatcher.
                            System.Windows.Application.Current.Dispatcher.Invoke(delegate ()
                            {
                                this.UpdateGridViewData();
                            });
                        });
                    }
                }
            }
        }

        private void AddingNewTag(object o)
        {
            if (o == null)
            {
                return;
            }
            if (o.GetType() != typeof(Tag))
            {
                return;
            }
            Tag tag = (Tag)o;
            tag.PropertyChanged += delegate (object i, PropertyChangedEventArgs e)
            {
                // This handler inserts the captured tag only while its ID is 0; once the tag has
                // an ID, this handler no longer saves its edits.
                if (tag.ID == 0)
                {
                    this.UpdateTag(tag);
                }
            };
        }

        private void UpdateGridViewData()
        {
            // Clearing and refilling replaces every row object, and each new one gets a handler
            // that saves it on change only when its ID is above 0, leaving rows without an ID to
            // AddingNewTag.
            this.Tags.Clear();
            using (Main main = base.IUContainer.Resolve<Main>(new ResolverOverride[0]))
            {
                foreach (Tag tag in from lTag in main.Tags.GetAll()
                                    orderby lTag.Name.ToLower()
                                    select lTag)
                {
                    this.Tags.Add(tag);
                    tag.PropertyChanged += delegate (object o, PropertyChangedEventArgs e)
                    {
                        if (tag.ID > 0)
                        {
                            this.UpdateTag(tag);
                        }
                    };
                }
            }
        }

        /// <summary>
        /// Inserts when the tag has no positive ID and otherwise updates the row matching id = ID;
        /// only the insert path sets updateGridView, so the grid is reloaded after inserts but not
        /// after updates. The flag is read by the continuation after the try block has finished.
        /// </summary>
        private void UpdateTag(Tag tag)
        {
            bool updateGridView = false;
            try
            {
                using (Main main = this.IUContainer.Resolve<Main>(new ResolverOverride[0]))
                {
                    if (tag.ID <= 0)
                    {
                        updateGridView = true;
                        main.Tags.Insert(ref tag);
                    }
                    else
                    {
                        main.Tags.Update(tag, string.Format("id = {0}", tag.ID));
                    }
                }
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
            }
            finally
            {
                // ReadAll runs even when the insert or update throws, because it sits in finally.
                Task.Factory.StartNew(delegate ()
                {
                    this.IUContainer.Resolve<ContentReader>(new ResolverOverride[0]).ReadAll();
                }).ContinueWith(delegate (Task t)
                {
                    if (updateGridView)
                    {
                        System.Windows.Application.Current.Dispatcher.Invoke(delegate ()
                        {
                            this.UpdateGridViewData();
                        });
                    }
                });
            }
        }
    }
}
